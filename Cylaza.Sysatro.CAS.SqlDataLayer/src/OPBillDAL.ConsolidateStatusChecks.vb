' Backs the consolidated OP bill screens with three database checks: one lists bills whose master
' totals disagree with the sum of their detail lines, one returns how a bill was paid, and one
' decides whether a bill may still be edited. Each public method opens its own OleDb connection
' and reuses one command for every statement. Before each execution it rebinds the positional
' parameters through BindPositionalValues, and in Finally it disposes the command and the
' connection. The hospital code and the counter come from the ASP.NET session, so these methods
' must run inside a web request that has that session set. On any exception they log through
' AppSettings.SaveTextToFile and return Nothing instead of an empty result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web


Partial Public Class OPBillDAL
    ''' <summary>
    ''' Returns one row per bill, OP number and patient for the given bill serial in the session
    ''' hospital, but only where the master net or tax total differs from the summed detail lines.
    ''' An empty table means the totals agree or no uncancelled bill matched; Nothing means the
    ''' query failed.
    ''' </summary>
    Public Function GetDetailMasterDifference(ByVal opcSlno As String) As DataTable
        Dim sSQL As String = ""
        Dim oDB As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim dt As New DataTable

        Try
            cn.ConnectionString = oDB.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' A missing HoCode session value makes ToString throw, and the Catch turns that into a
            ' Nothing result.
            Dim sHoCode As String = HttpContext.Current.Session("HoCode").ToString()
            sSQL = "Select A.Op_No,A.Opc_Slno,A.Pt_No,Sum(A.Masternet) Masternet, Sum(A.Mastertax) Mastertax," & _
                    "Sum(A.Detailnet) Detailnet,Sum(A.Detailtax) Detailtax From (" & _
                    "Select Op_No,Opc_Slno,Pt_No,Sum(Nvl(Opn_Netamt,0)) Masternet, Sum(Nvl(Opn_Tottax,0)) Mastertax," & _
                    "0 Detailnet,0 Detailtax From Opbillmast Where Nvl(Opn_Cancel,'N') = 'N' And Opc_Cacr             In ('C','R') And Opbillmast.Opc_Slno   = ?" & _
                    " And Opbillmast.Mh_Code    = ? Group By Opc_Slno,Op_No,Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Opc_Slno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax," & _
                    " Sum(Nvl(X.Rpn_Netamt,0)) Detailnet,Sum(Nvl(X.Rpn_Tottax,0)) Detailtax" & _
                    " From Receiptdetl X,Opbillmast Y Where X.Opc_Slno          = Y.Opc_Slno" & _
                    " And Nvl(Y.Opn_Cancel,'N') = 'N' And Nvl(X.Rpc_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ?" & _
                    " And Y.Mh_Code             = ? Group By X.Opc_Slno,Y.Op_No,Y.Pt_No" & _
                    " Union All" & _
                    " Select Z.Op_No,Y.Opc_Slno,Z.Pt_No,Sum(0) Masternet,Sum(0) Mastertax, Sum(Nvl(X.Rpn_Netamt,0)*-1) Detailnet," & _
                    "Sum(Nvl(X.Rfn_Tottax,0)) * -1 Detailtax From Refundreceiptdetl X,Receiptdetl Y,Opbillmast Z,Refundreceiptmast R" & _
                    " Where X.Rpc_Slno          = Y.Rpc_Slno And X.Rpc_Cnt             = Y.Rpc_Cnt" & _
                    " And Y.Opc_Slno            = Z.Opc_Slno And R.Rfc_Slno            = X.Rfc_Slno And R.Rfc_Cacr           In ('O') And Nvl(Z.Opn_Cancel,'N') = 'N'" & _
                    " And Nvl(X.Rfc_Cancel,'N') = 'N' And Z.Opc_Cacr           <> 'M' And Z.Opc_Slno            = ? And Z.Mh_Code             = ?" & _
                    " Group By Y.Opc_Slno,Z.Op_No,Z.Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Opc_Slno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax, Sum((Nvl(X.Pdn_Rate,0)*Nvl(X.Pdn_Qty,0))-Nvl(Bmn_Disamt,0)) Detailnet," & _
                    " Sum(Nvl(X.Bdn_Tottax,0)) Detailtax From Billdetl X,Opbillmast Y Where X.Opc_Slno          = Y.Opc_Slno" & _
                    " And Nvl(Y.Opn_Cancel,'N') = 'N' And Nvl(X.Bmc_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ?" & _
                    " And Y.Mh_Code             = ? Group By X.Opc_Slno,Y.Op_No,Y.Pt_No" & _
                    " Union All" & _
                    " Select Z.Op_No,Y.Opc_Slno,Z.Pt_No,Sum(0) Masternet,Sum(0) Mastertax, Sum(Nvl(X.Rfn_Netamt,0))*-1 Detailnet," & _
                    "Sum(Nvl(X.Rfn_Tottax,0)) * -1 Detailtax From Refundbilldetl X,Billdetl Y,Opbillmast Z,Refundbillmast R" & _
                    " Where X.Bmc_Slno          = Y.Bmc_Slno And Y.Opc_Slno            = Z.Opc_Slno And X.Bmc_Cnt             = Y.Bmc_Cnt And X.Rfc_Slno            = R.Rfc_Slno" & _
                    " And R.Rfc_Cacr           In ('O') And Nvl(Z.Opn_Cancel,'N') = 'N' And Nvl(X.Rfc_Cancel,'N') = 'N' And Z.Opc_Cacr           <> 'M' And Z.Opc_Slno            = ?" & _
                    " And Z.Mh_Code             = ? Group By Y.Opc_Slno,Z.Op_No,Z.Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Opc_Slno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax, Sum(Nvl(X.Bdn_Amount,0)) Detailnet," & _
                    "Sum(Nvl(X.Bmn_Saletax,0)) Detailtax From Pbilldetl X,Opbillmast Y Where X.Opc_Slno          = Y.Opc_Slno And Nvl(Y.Opn_Cancel,'N') = 'N'" & _
                    " And Nvl(X.Bdc_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ? And " & _
                    "Y.Mh_Code             = ? Group By X.Opc_Slno,Y.Op_No,Y.Pt_No" & _
                    " Union All Select A.Op_No,A.Opc_Slno,A.Pt_No,Sum(A.Masternet) Masternet,Sum(A.Mastertax) Mastertax, Sum(A.Detailnet) Detailnet,Sum(A.Detailtax) Detailtax From" & _
                    " (Select S.Op_No,S.Opc_Slno,S.Pt_No,0 Masternet,0 Mastertax," & _
                    " (Nvl(Z.Mrn_Amount,0)-Nvl(Z.Mrn_Disamt,0)) * -1 Detailnet,(Nvl(Z.Mrn_Saletax,0)) * -1 Detailtax" & _
                    " From Pbilldetl Y ,Mretdetl Z ,Opbillmast S,Mretmast Where" & _
                    " S.Opc_Slno                 = Y.Opc_Slno" & _
                    " And Z.Bmc_Slno                   = Y.Bmc_Slno" & _
                    " And Z.It_Code                    = Y.It_Code" & _
                    " And Z.Itc_Docno                  = Y.Itc_Docno" & _
                    " And Z.Itc_Doctype                = Y.Itc_Doctype" & _
                    " And Z.Itc_Slno                   = Y.Itc_Slno" & _
                    " And S.Opc_Slno                   = Y.Opc_Slno" & _
                    " And Z.Mrc_Cacr                  In ('O')" & _
                    " And Nvl(Mretmast.Mrc_Cancel,'N') = 'N'" & _
                    " And Mretmast.Mrc_Slno            =Z.Mrc_Slno" & _
                    " And S.Opc_Cacr                  <> 'M'" & _
                    " And Nvl(Z.Mrc_Cancel,'N')        = 'N'" & _
                    " And Nvl(S.Opn_Cancel,'N')        = 'N'" & _
                    " And S.Mh_Code                    = ?" & _
                    " And S.Opc_Slno                   = ? ) A" & _
                    " Group By A.Opc_Slno,A.Op_No,A.Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Operation_Opslno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax," & _
                    " Sum(Nvl(Srn_Operation,0)-Nvl(Srn_Operdis,0)) Detailnet,Sum(Nvl(X.Srn_Opertottax,0)) Detailtax From Patsurgery X,Opbillmast Y" & _
                    " Where X.Operation_Opslno  = Y.Opc_Slno And Nvl(Y.Opn_Cancel,'N') = 'N'" & _
                    " And Nvl(X.Src_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ?" & _
                    " And Y.Mh_Code             = ? Group By X.Operation_Opslno,Y.Op_No,Y.Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Theater_Opslno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax," & _
                    " Sum(Nvl(Srn_Theater,0)-Nvl(Srn_Theardis,0)) Detailnet,Sum(Nvl(X.Srn_Theattottax,0)) Detailtax From Patsurgery X,Opbillmast Y" & _
                    " Where X.Theater_Opslno    = Y.Opc_Slno And Nvl(Y.Opn_Cancel,'N') = 'N'" & _
                    " And Nvl(X.Src_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ?" & _
                    " And Y.Mh_Code             = ? Group By X.Theater_Opslno,Y.Op_No,Y.Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Opc_Slno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax," & _
                    " Sum(X.Pdn_Amount) Detailnet,Sum(Nvl(X.Psn_Tottax,0)) Detailtax From Patsurother X,Opbillmast Y" & _
                    " Where X.Opc_Slno          = Y.Opc_Slno And Nvl(Y.Opn_Cancel,'N') = 'N'" & _
                    " And Nvl(X.Src_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ?" & _
                    " And Y.Mh_Code             = ? Group By X.Opc_Slno,Y.Op_No,Y.Pt_No" & _
                    " Union All" & _
                    " Select Y.Op_No,X.Opc_Slno,Y.Pt_No,Sum(0) Masternet,Sum(0) Mastertax," & _
                    " Sum(Nvl(Srn_Amount,0)-Nvl(Srn_Discount,0)) Detailnet,Sum(Nvl(X.Psn_Tottax,0)) Detailtax From Patsurdetl X,Opbillmast Y" & _
                    " Where X.Opc_Slno          = Y.Opc_Slno And Nvl(Y.Opn_Cancel,'N') = 'N'" & _
                    " And Nvl(X.Src_Cancel,'N') = 'N' And Y.Opc_Cacr           <> 'M' And Y.Opc_Slno            = ?" & _
                    " And Y.Mh_Code             = ?" & _
                    " Group By X.Opc_Slno,Y.Op_No,Y.Pt_No ) A" & _
                    " Group By A.Opc_Slno,A.Op_No,A.Pt_No Having Sum(A.Masternet) <> Sum(A.Detailnet) Or Sum(A.Mastertax) <> Sum(A.Detailtax)" & _
                    " Order By 2"
            cmd.CommandText = sSQL
            ' OleDb binds by position, so these 22 values must follow the placeholders in order.
            ' The first six branches each take the serial and then the hospital code. The
            ' medicine-return branch takes them reversed, because its filter lists Mh_Code first.
            ' Four more serial and hospital pairs follow, and adding or reordering a branch means
            ' changing this list to match.
            BindPositionalValues(cmd, _
                    opcSlno, sHoCode, opcSlno, sHoCode, opcSlno, sHoCode, _
                    opcSlno, sHoCode, opcSlno, sHoCode, opcSlno, sHoCode, _
                    sHoCode, opcSlno, _
                    opcSlno, sHoCode, opcSlno, sHoCode, opcSlno, sHoCode, opcSlno, sHoCode)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            oDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection also closes it when an exception skipped cn.Close.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns how a bill was paid. For a bill whose Opc_Cacr is R, it first returns the
    ''' partial-payment collections recorded against that bill, with the literal 'P' in place of
    ''' Opc_Cacr. When there are none, or the bill is of any other kind, it returns the payment
    ''' columns stored on Opbillmast itself.
    ''' </summary>
    Public Function GetConsolidateCollection(ByVal opcSlno As String) As DataTable
        Dim sSQL As String = ""
        Dim oDB As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim dt As New DataTable
        Dim sCacr As String

        Try
            cn.ConnectionString = oDB.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' This lookup filters by serial only, not by hospital, unlike the collection query
            ' below.
            sSQL = "Select Opc_Cacr From Opbillmast Where Opc_Slno = ?"
            cmd.CommandText = sSQL
            BindPositionalValues(cmd, opcSlno)
            ' With no matching bill, ExecuteScalar gives Nothing, which compares unequal to "R".
            ' The else branch then runs and returns an empty table.
            sCacr = cmd.ExecuteScalar
            If sCacr = "R" Then
                ' A collection counts only when its master is flagged for partial payment and
                ' neither that master nor the detail row linking it to module OPC and this bill is
                ' cancelled.
                sSQL = "Select 'P' Opc_Cacr,Rc_No,Rcn_Card,Rcn_Cash,Rcn_Chk,Rcn_Dd,Rcn_Neft,Rcd_Chqdddate,Rcc_Chqddno," &
                " Rcc_Accno,Rcc_Bank,Rcc_Hosbkccode,Rpc_Banktranstype,Sw_Code,Bp_Code,Rcn_Neft,Rcc_Crname,Cu_Code" &
                " From Recpcollectionmast Where Rcc_Partialpay = 'Y' And Nvl(Rcc_Cancel,'N') = 'N'" &
                " And Rcc_Slno In (Select Rcc_Slno From Recpcollectiondetl Where Modules = 'OPC' " &
                "And Moduleslno = ? And Mh_Code = ? And Nvl(Rcc_Cancel,'N') = 'N')"
                cmd.CommandText = sSQL
                BindPositionalValues(cmd, opcSlno, HttpContext.Current.Session("HoCode").ToString())
                Using dr As OleDbDataReader = cmd.ExecuteReader
                    dt.Load(dr)
                End Using
                ' The fallback loads into the same table, which keeps the collection columns while
                ' DataTable.Load adds the bill columns it lacks. Columns present in both, such as
                ' Opc_Cacr, Sw_Code and Bp_Code, get filled, and the collection-only columns stay
                ' empty.
                If dt.Rows.Count <= 0 Then
                    sSQL = "Select Opc_Cacr,Opn_Cash,Opn_Cheque,Opc_Chqno,Opd_Chqdate,Opc_Accno,Opc_Bank," &
                     " Opn_Card,Opd_Expdate,Opc_Cardno,Opc_Cardname,Opc_Cardappcode,Bmc_Ccauthcode," &
                     " Sw_Code,Opc_Banktranstype,Bp_Code,Opc_Hosbkccode,OPC_SWBKCODE From Opbillmast Where Opc_Slno = ?"
                    cmd.CommandText = sSQL
                    BindPositionalValues(cmd, opcSlno)
                    Using dr As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(dr)
                    End Using
                End If
            Else
                sSQL = "Select Opc_Cacr,Opn_Cash,Opn_Cheque,Opc_Chqno,Opd_Chqdate,Opc_Accno,Opc_Bank," &
                    " Opn_Card,Opd_Expdate,Opc_Cardno,Opc_Cardname,Opc_Cardappcode,Bmc_Ccauthcode," &
                    " Sw_Code,Opc_Banktranstype,Bp_Code,Opc_Hosbkccode,OPC_SWBKCODE From Opbillmast Where Opc_Slno = ?"
                cmd.CommandText = sSQL
                BindPositionalValues(cmd, opcSlno)
                Using dr As OleDbDataReader = cmd.ExecuteReader
                    dt.Load(dr)
                End Using
            End If
            cn.Close()
            Return dt
        Catch ex As Exception
            oDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Decides whether a consolidated bill may still be edited and returns the reason it may not,
    ''' or an empty string when every check passes. Nothing comes back after an exception, and a
    ''' serial with no Opbillmast row ends that way because the later reads of dt.Rows(0) fail. The
    ''' checks run in a fixed order and each failure overwrites sErrMsg, so when several fail the
    ''' caller sees only the last one.
    ''' </summary>
    Public Function CheckConsolidateStatus(ByVal opcslno As String, ByVal sFrom As String) As String
        Dim sSql As String = ""
        Dim oAppDB As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sErrMsg As String
        Dim sOpdate As String
        Dim sFirst As String
        Dim oDateTime As Date
        Dim dt As New DataTable
        sErrMsg = ""
        Try
            cn.ConnectionString = oAppDB.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Dim oFun As New ClassDbFunctions
            Dim dtOp As New DataTable
            Dim dtUser As New DataTable
            Dim sEdUsCode As String
            Dim iCount As Integer

            dt = New DataTable
            ' Opd_Date is cut to the day for the date comparisons, while Billdate keeps the full
            ' time stamp for the back-days limit. Us_Code, Cn_Code and Mh_Code drive the close,
            ' counter and posting checks.
            sSql = "Select Trunc(Opd_Date) Opd_Date,Opd_Date Billdate,Us_Code,Cn_Code,Mh_Code,Opc_Claim From Opbillmast Where Opc_Slno = ?"
            cmd.CommandText = sSql
            BindPositionalValues(cmd, opcslno)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then
                sOpdate = IIf(IsDBNull(dt.Rows(0).Item("Opd_Date")), "", dt.Rows(0).Item("Opd_Date"))
            End If

            'user cash close
            If sOpdate <> "" Then
                oFun.ConvertToDate(sOpdate, oDateTime, "dd/MM/yyyy")
            End If
            ' The hospital setting chooses which close check runs: Y looks for a user-wise cash
            ' close that covers this bill, and any other value looks for a counter day close.
            sSql = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cmd.CommandText = sSql
            BindPositionalValues(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
            sFirst = cmd.ExecuteScalar
            ' A cash close counts when it belongs to the bill's user, is dated on or after the
            ' bill's day, is of the consolidated OP billing type, and has a serial range that
            ' includes this bill.
            If sFirst = "Y" Then
                sSql = "SELECT COUNT(*) "
                sSql = sSql & "FROM CASHCLOSEMAST, "
                sSql = sSql & "  CASHCLOSEDETL "
                sSql = sSql & "WHERE CASHCLOSEMAST.CMC_SLNO    = CASHCLOSEDETL.CMC_SLNO "
                sSql = sSql & "AND CASHCLOSEMAST.US_CODE       = ? "
                sSql = sSql & "AND CASHCLOSEMAST.CMD_DATE     >= to_date( ?,'dd/mm/yyyy hh12:mi:ss AM') "
                sSql = sSql & "AND CASHCLOSEDETL.CDC_TRANSTYPE = 'Consolidate OP Billing' "
                sSql = sSql & "AND (? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL)"
                cmd.CommandText = sSql
                BindPositionalValues(cmd, dt.Rows(0).Item("US_CODE").ToString, oFun.GetDateString(dt.Rows(0).Item("OPD_DATE"), "dd/MM/yyyy"), opcslno)
                iCount = cmd.ExecuteScalar
            Else
                ' A day close counts when it belongs to the bill's counter and its OP bill range
                ' includes this serial.
                sSql = "SELECT COUNT(*) "
                sSql = sSql & "FROM OPDAYCLOSE "
                sSql = sSql & "WHERE OPDAYCLOSE.CN_CODE = ? "
                sSql = sSql & "AND (? BETWEEN OPDAYCLOSE.DAC_OPBILLFROM AND OPDAYCLOSE.DAC_OPBILLTO)"
                cmd.CommandText = sSql
                BindPositionalValues(cmd, dt.Rows(0).Item("CN_CODE").ToString, opcslno)
                iCount = cmd.ExecuteScalar
            End If
            If iCount > 0 Then
                sErrMsg = "Cannot edit this bill. User wise cash close/Day close had done"
            End If

            ' Any uncancelled consolidated refund against the bill blocks editing.
            sSql = "SELECT COUNT (*) "
            sSql = sSql & "FROM opbillrefundmast "
            sSql = sSql & "WHERE opbillrefundmast.opc_slno IN (?) "
            sSql = sSql & "AND NVL(opbillrefundmast.roc_cancel,'N')='N' "
            cmd.CommandText = sSql
            BindPositionalValues(cmd, opcslno)
            Dim iClaimcount As Integer
            iClaimcount = cmd.ExecuteScalar

            If iClaimcount > 0 Then
                sErrMsg = "Cannot edit this bill. Consolidated refund had made"
            End If
            ' Sums the uncancelled collection detail amounts posted against this bill for module
            ' OPC. The outer Nvl makes the sum 0 when there are no rows, so any collected amount
            ' above zero blocks editing.
            sSql = "SELECT NVL(SUM(NVL(RECPCOLLECTIONDETL.RCN_AMOUNT,0)),0) amount "
            sSql = sSql & "FROM RECPCOLLECTIONMAST, "
            sSql = sSql & "  RECPCOLLECTIONDETL "
            sSql = sSql & "WHERE RECPCOLLECTIONMAST.RCC_SLNO          = RECPCOLLECTIONDETL.RCC_SLNO "
            sSql = sSql & "AND MODULES                                = 'OPC' "
            sSql = sSql & "AND MODULESLNO   IN (?) "
            sSql = sSql & "AND NVL(RECPCOLLECTIONDETL.RCC_CANCEL,'N') = 'N'"
            cmd.CommandText = sSql
            BindPositionalValues(cmd, opcslno)
            Dim iCreditvBLcount As Double
            iCreditvBLcount = cmd.ExecuteScalar
            If iCreditvBLcount > 0 Then
                sErrMsg = "Cannot edit this bill. Credit bill collection had done"
            End If
            ' Len of a missing session value is 0, so this check runs only when the session holds
            ' a counter. It then blocks bills raised at a different counter.
            If Len(HttpContext.Current.Session("OpCounter")) > 0 Then
                If HttpContext.Current.Session("OpCounter") <> dt.Rows(0).Item("CN_CODE").ToString Then
                    sErrMsg = "Cannot edit this bill. Counter is different"
                End If
            End If
            ' The back-days limit applies only when the caller passes C. Mode D measures the limit
            ' in days, and any other mode measures it in hours.
            If sFrom = "C" Then
                sSql = "select NVL(OPC_BACKDAYSEDITMODE,'D')OPC_BACKDAYSEDITMODE from VW_OPPARAM where MH_CODE=?"
                cmd.CommandText = sSql
                BindPositionalValues(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
                Dim iBacketype As String = If(cmd.ExecuteScalar, "D")
                sSql = "select NVL(OPN_BACKDAYS,365)OPN_BACKDAYS from VW_OPPARAM where MH_CODE=?"
                cmd.CommandText = sSql
                BindPositionalValues(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
                ' With no VW_OPPARAM row for the hospital, both reads give Nothing, and the same
                ' defaults as the NVL calls apply: mode "D" with a limit of 365.
                Dim iBacketday As Integer = If(cmd.ExecuteScalar, 365)
                If iBacketype = "D" Then
                    ' Example: with a limit of 3 days, a bill saved four days ago has a Billdate
                    ' earlier than now minus 3 days, so it is blocked, while one saved two days
                    ' ago passes. The singular wording is used only for a limit of exactly 1.
                    If (System.DateTime.Now.AddDays(-iBacketday) >= dt.Rows(0).Item("Billdate")) Then
                        If iBacketday = 1 Then
                            sErrMsg = "Cannot edit bills saved before " & iBacketday & " day"
                        Else
                            sErrMsg = "Cannot edit bills saved before " & iBacketday & " days"
                        End If
                    End If
                Else
                    ' Example: with a mode other than D and a limit of 24, a bill saved 30 hours
                    ' ago is blocked and one saved 10 hours ago is not.
                    If (System.DateTime.Now.AddHours(-iBacketday) >= dt.Rows(0).Item("Billdate")) Then
                        If iBacketday = 1 Then
                            sErrMsg = "Cannot edit bills saved before " & iBacketday & " hour"
                        Else
                            sErrMsg = "Cannot edit bills saved before " & iBacketday & " hours"
                        End If
                    End If
                End If
            End If
            'opconslidated
            sSql = "SELECT COUNT(trc_module) "
            sSql = sSql & "FROM transblcklog "
            sSql = sSql & "WHERE trc_module ='OP' "
            sSql = sSql & "AND trc_screen   ='CRGN' "
            sSql = sSql & "AND trc_pkslno   IN (?) "
            cmd.CommandText = sSql
            BindPositionalValues(cmd, opcslno)
            Dim iOpconslicount As Integer = cmd.ExecuteScalar
            ' A transblcklog row for module OP, screen CRGN and this bill marks the bill as held
            ' for refund. Only the first such row supplies the user and machine named in the
            ' message.
            If iOpconslicount > 0 Then
                sSql = "SELECT trc_MACHINE, "
                sSql = sSql & "  trc_OSUSER, "
                sSql = sSql & "  trc_EDUSCODE "
                sSql = sSql & "FROM transblcklog "
                sSql = sSql & "WHERE trc_module ='OP' "
                sSql = sSql & "AND trc_screen   ='CRGN' "
                sSql = sSql & "AND trc_pkslno  IN (?)"
                cmd.CommandText = sSql
                BindPositionalValues(cmd, opcslno)
                Using dr As OleDbDataReader = cmd.ExecuteReader
                    dtOp.Load(dr)
                End Using
                sSql = "select usc_name from users where us_code=? "
                cmd.CommandText = sSql
                ' The user's name is looked up from the code stored in the lock row. With no users
                ' row, ExecuteScalar gives Nothing and the message shows an empty name.
                BindPositionalValues(cmd, dtOp.Rows(0).Item("trc_EDUSCODE").ToString)
                sEdUsCode = cmd.ExecuteScalar
                sErrMsg = "Consolidate Bill is taken for refund by " & sEdUsCode & " Machine : " & dtOp.Rows(0).Item("trc_MACHINE").ToString
            End If
            ' To check FA posting done for that date
            sSql = "SELECT POD_DATE "
            sSql = sSql & "FROM post "
            sSql = sSql & "WHERE POC_FLAG = 'OPP' "
            sSql = sSql & "AND MH_CODE=? "
            cmd.CommandText = sSql
            BindPositionalValues(cmd, dt.Rows(0).Item("MH_CODE").ToString)
            Dim oDate As Date
            ' ExecuteScalar takes the posting date from the first row returned. With no posting
            ' row for the hospital it gives Nothing, so oDate stays at the default minimum Date
            ' and the check below passes.
            oDate = cmd.ExecuteScalar
            ' A posting dated on or after the bill's day blocks editing.
            If oDate >= dt.Rows(0).Item("OPD_DATE") Then
                sErrMsg = "Cannot edit this bill.FA posting had done"
            End If
            Dim iClaimInitiated As Integer = 0
            ' dt holds the rows read for this serial, and any row with a non-empty Opc_Claim means
            ' claim submission has begun. iCount is reused here as the loop index, since the close
            ' count is no longer needed.
            For iCount = 0 To dt.Rows.Count - 1
                If dt.Rows(iCount).Item("Opc_Claim").ToString <> "" Then
                    iClaimInitiated = 1
                End If
            Next
            If iClaimInitiated = 1 Then
                sErrMsg = "Cannot edit this bill. Claim submission had started"
            End If
            ' An empty string here means every check passed.
            Return sErrMsg
        Catch ex As Exception
            oAppDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Shared by every query in this class. The command is reused across statements, so its
    ''' parameters are cleared first. Each value is then added in order under the name ?, and OleDb
    ''' ignores the name and binds by position.
    ''' </summary>
    Private Shared Sub BindPositionalValues(ByVal cmd As OleDbCommand, ByVal ParamArray values() As String)
        cmd.Parameters.Clear()
        For Each value As String In values
            ' A Nothing value is bound as an empty string, so no null reference is ever added as a
            ' parameter value.
            cmd.Parameters.AddWithValue("?", If(value, String.Empty))
        Next
    End Sub
End Class
