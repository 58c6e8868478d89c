' Reads and writes receipt collection data in an Oracle database through OLE DB, where a receipt
' master row holds running totals and its detail rows hold individual bill settlements. Each
' method opens its own connection from AppSettings, builds its SQL text piece by piece and binds
' "?" markers by position, so parameters must be added in the order their markers appear in the
' final text. Hospital scoping uses the session "HoCode" value when a central-hospital flag is
' "Y". The insert path adds a detail row, adds its amounts onto the master and updates the latest
' claim status row, all in one transaction. Failures are logged through SaveTextToFile and surface
' as Nothing or False.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.SqlDbType
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Lists receipt masters that are not cancelled and whose collected total exceeds their refund
    ''' total, newest serial first. The default date #12:00:00 AM# equals a Date's Nothing value, so
    ''' leaving either date out skips the date filter. An empty receipt number or serial likewise
    ''' adds no filter. Returns Nothing after logging if anything fails.
    ''' </summary>
    Public Function GetRecieptDetails(Optional FromDate As Date = #12:00:00 AM#, Optional ToDAte As Date = #12:00:00 AM#, Optional RecieptNo As String = "", Optional ReciepSlNo As String = "", Optional Mhcode As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim appset As New AppSettings
        Dim Sql As String = ""
        Dim dtResult As New DataTable
        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Sql = "  SELECT RCC_SLNO, DISCOUNTCATEGORY.DCC_DESC DisCategory,DISCOUNTAUTHORITY.DAC_DESC DisAuthority, "
            Sql = Sql & "       RC_NO,  "
            Sql = Sql & "        TO_CHAR (RCD_DATE, 'dd/mm/yyyy') RCD_DATE,  "
            Sql = Sql & "       RECPCOLLECTIONMAST.CU_CODE,  "
            Sql = Sql & "       CUSTOMER.CUC_NAME,  "
            ' NVL turns missing amounts into 0, so the sums below stay numeric even when a payment
            ' mode was never used.
            Sql = Sql & "       NVL(RCN_AMOUNT,0) BILLAMOUNT,NVL(RCN_DISCOUNT,0) DISCOUNT,NVL(RCD_PENDAMT,0) PENDING,  "
            Sql = Sql & "       NVL(RCN_DISPUT,0) WRITEOFF,NVL(RCN_ETCAMT,0) EXTRA,  "
            ' Amount adds five payment modes while REFUND below adds four, with no NEFT refund
            ' column. Cash 1000 plus cheque 500 with a cash refund of 200 gives Amount 1500 and
            ' REFUND 200.
            Sql = Sql & "       RCN_DISPUT,nvl(RCN_CASH,0)+nvl(RCN_CHK,0)+NVL(RCN_DD,0)+NVL(RCN_CARD,0)+NVL(RCN_NEFT,0) Amount,  "
            Sql = Sql & "       (NVL(RFN_CASH,0)+NVL(RFN_CHK,0)+NVL(RFN_DD,0)+NVL(RFN_CARD,0)) REFUND,"
            Sql = Sql & "       RCN_CASH,  "
            Sql = Sql & "       RCN_CHK,  "
            Sql = Sql & "       RCN_DD,  "
            Sql = Sql & "       RCD_CHQDDDATE,  "
            Sql = Sql & "       RCC_CHQDDNO,  "
            Sql = Sql & "       RCC_ACCNO,  "
            Sql = Sql & "       RCC_BANK,  "
            Sql = Sql & "       RCC_CANCEL,  "
            Sql = Sql & "       RCC_FINYEAR,  "
            Sql = Sql & "       NVL(CUN_TDSPER,0) CUN_TDSPER,  "
            Sql = Sql & "       RCC_WITHDETAILS, "
            Sql = Sql & "       nvl(CUN_CRDAYS,0) CUN_CRDAYS,nvl(RCC_PATIENTADVANCE,'N') PATIENTADVANCE ,RCC_PTNO,PATIENT.PTC_PTNAME ,nvl(RCC_DOCATTACH,'N') FILEATTACH,"
            Sql = Sql & " RECPCOLLECTIONMAST.DC_CODE,RECPCOLLECTIONMAST.DA_CODE "
            ' Customer and Customer_multi are inner joins, so a receipt whose customer lacks a row
            ' in either table is left out. Discount category, discount authority and patient use
            ' outer joins and only leave their columns empty.
            Sql = Sql & "  FROM RECPCOLLECTIONMAST, Customer,DISCOUNTCATEGORY,DISCOUNTAUTHORITY,Customer_multi ,PATIENT"
            Sql = Sql & " WHERE RECPCOLLECTIONMAST.CU_CODE = CUSTOMER.CU_CODE  "
            Sql = Sql & " and RECPCOLLECTIONMAST.CU_CODE = Customer_multi.CU_CODE  "
            ' Keeps only receipts where collected exceeds refunded. With the example above, 1500 >
            ' 200 keeps the row, and a full refund of 1500 would drop it.
            Sql = Sql & " AND  (NVL(RCN_CASH,0)+NVL(RCN_CHK,0)+NVL(RCN_DD,0)+NVL(RCN_CARD,0)+NVL(RCN_NEFT,0))>(NVL(RFN_CASH,0)+NVL(RFN_CHK,0)+NVL(RFN_DD,0)+NVL(RFN_CARD,0))"
            Sql = Sql & " and  DISCOUNTCATEGORY.DC_CODE (+)=RECPCOLLECTIONMAST.DC_CODE "
            Sql = Sql & "  and  DISCOUNTAUTHORITY.DA_CODE (+)=RECPCOLLECTIONMAST.DA_CODE "
            ' A null cancel flag counts as not cancelled.
            Sql = Sql & " and nvl(RECPCOLLECTIONMAST.RCC_CANCEL,'N')='N' "
            Sql = Sql & " AND  RECPCOLLECTIONMAST.RCC_PTNO=PATIENT.PT_NO(+) "
            ' Both bounds must be set, and the filter covers FromDate at 00:00:00 through ToDAte
            ' at 23:59:59. Any time part of the arguments is ignored, so passing one day for both
            ' covers that whole day.
            If FromDate <> Nothing And ToDAte <> Nothing Then
                Sql = Sql & "  And  RCD_DATE  BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND to_date('" & ToDAte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The central-hospital flag is read from the HOSPITAL table here, while the other
            ' methods read it from the session. No parameter has been added yet, so the scalar
            ' query runs with none.
            Dim ssql As String
            ssql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = ssql
            ' ExecuteScalar takes the first column of the first row. Convert.ToString turns a null
            ' or missing result into an empty string, which skips the hospital filter.
            Dim obj As Object = Convert.ToString(cmd.ExecuteScalar)
            If obj = "Y" Then
                ' An explicit Mhcode wins, and the session "HoCode" is used only when none is
                ' passed. The session value must exist in that case, or ToString throws and the
                ' method returns Nothing.
                If Mhcode = "" Then
                    Sql = Sql & "      AND RECPCOLLECTIONMAST.MH_CODE=? "
                    cmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                Else
                    Sql = Sql & "      AND RECPCOLLECTIONMAST.MH_CODE=? "
                    cmd.Parameters.AddWithValue("?", Mhcode)
                End If
            End If

            ' These markers come after the optional MH_CODE marker, matching the order in which
            ' their parameters are added.
            If RecieptNo.Trim.Length <> 0 Then
                Sql = Sql & "       AND RECPCOLLECTIONMAST.RC_NO = ? "
                cmd.Parameters.AddWithValue("?", RecieptNo)
            End If
            If ReciepSlNo.Trim.Length <> 0 Then
                Sql = Sql & "       AND RECPCOLLECTIONMAST.RCC_SLNO = ? "
                cmd.Parameters.AddWithValue("?", ReciepSlNo)
            End If
            Sql = Sql & " ORDER BY  RCC_SLNO DESC"
            cmd.CommandText = Sql
            Using oDR As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(oDR)
            End Using
            Return dtResult
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Totals all non-cancelled detail rows of one receipt serial. An aggregate without GROUP BY
    ''' always yields one row, and NVL makes every total 0 when nothing matches. Returns Nothing
    ''' after logging on failure.
    ''' </summary>
    Public Function GetTotalAmountByRecieptNo(Optional ReciepSlNo As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim appset As New AppSettings
        Dim Sql As String = ""
        Dim dtResult As New DataTable
        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' A missing session flag compares unequal to "Y", so no hospital filter is added.
            Dim CentralHospital = Web.HttpContext.Current.Session("CentralHospital")
            Sql = " SELECT NVL(SUM (RCN_AMOUNT),0) BILLAMOUNT, "
            Sql = Sql & "       NVL(SUM (RDN_DISCOUNT),0) Discount, "
            Sql = Sql & "       NVL(SUM (RCN_EXTAMT),0) EXTRA, "
            Sql = Sql & "       NVL(SUM (RCN_PENDAMT),0) PENDING, "
            Sql = Sql & "       NVL(SUM (RCN_DISPUT),0) WRITEOFF, "
            Sql = Sql & "       NVL(SUM (RSN_TDS),0) TDS "
            Sql = Sql & "  FROM RECPCOLLECTIONDETL "
            Sql = Sql & " WHERE RCC_SLNO = ? "
            ' The serial parameter is added right after its marker and before the optional MH_CODE
            ' one, keeping positional binding in step with the text.
            cmd.Parameters.AddWithValue("?", If(ReciepSlNo, ""))
            Sql = Sql & "  AND NVL(RCC_CANCEL,'N')='N' "
            If CentralHospital = "Y" Then
                Sql = Sql & "      AND MH_CODE=? "
                cmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            cmd.CommandText = Sql
            Using oDR As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(oDR)
            End Using
            Return dtResult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one detail row, adds its amounts onto the receipt master, and writes the settled,
    ''' written-off and rejected amounts onto the latest claim status batch for the bill. Every step
    ''' runs in one transaction. Returns True after commit; on failure it rolls back, logs and ends
    ''' without a Return, giving False.
    ''' </summary>
    Public Function InsertRecieptDetails(_receiptDto As ReceiptDetailsDto) As Boolean
        Dim appset As New AppSettings
        Dim con As New OleDbConnection
        Dim DS As New DataTable, dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim Trans As OleDbTransaction
        Dim Sql As String = ""
        Dim slno As String = ""
        Dim Batchno As String = ""
        Dim amount1 As Double = 0
        Dim Discount As Double = 0
        Dim writeoff As Double = 0
        Dim Pendings As Double = 0
        Dim Extra As Double = 0
        Dim dtls As Double = 0
        Dim TDS As Double = 0
        Dim RCC_NoS As String = ""
        Dim RCC_SLNoS As String = ""
        Dim billslno As String = ""
        Dim rejectamt As String = ""
        Dim settedamt As String = ""
        Dim wrtamt As String
        Dim BalanceAmount As Double = 0
        Dim BAmount As Double = 0


        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Trans = con.BeginTransaction
            cmd.Transaction = Trans
            Sql = Sql & " select NVL(MAX(RCN_SL),0)+1 from RECPCOLLECTIONDETL where RCC_SLNO=?  "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.RecieptSlno, ""))
            cmd.CommandText = Sql
            ' The computed number is written back into the caller's DTO, so the caller sees the
            ' Order that was used.
            _receiptDto.Order = Long.Parse(cmd.ExecuteScalar)
            cmd.Parameters.Clear()
            Sql = " INSERT INTO RECPCOLLECTIONDETL (RCC_SLNO, "
            Sql = Sql & "                                MODULES, "
            Sql = Sql & "                                RCN_SL, "
            Sql = Sql & "                                RC_NO, "
            Sql = Sql & "                                RCD_DATE, "
            Sql = Sql & "                                MODULESLNO, "
            Sql = Sql & "                                OU_CODE, "
            Sql = Sql & "                                CN_CODE, "
            Sql = Sql & "                                RCN_AMOUNT, "
            Sql = Sql & "                                RCN_DISPUT, "
            Sql = Sql & "                                PT_NO, "
            Sql = Sql & "                                IP_NO, "
            Sql = Sql & "                                PTC_PTNAME, "
            Sql = Sql & "                                RCC_CANCEL, "
            Sql = Sql & "                                BILLNO, "
            Sql = Sql & "                                BILLDATE, "
            Sql = Sql & "                                RDN_DISCOUNT, "
            Sql = Sql & "                                RCD_ENTEREDDATE, "
            Sql = Sql & "                                RCN_PENDAMT, "
            Sql = Sql & "                                RCN_EXTAMT, "
            Sql = Sql & "                                RCC_REMARKS, "
            Sql = Sql & "                                RCC_CLAIMNO, "
            Sql = Sql & "                                RSN_TDS, "
            Sql = Sql & "                                MH_CODE, "
            Sql = Sql & "                                RSN_TDSPER, "
            Sql = Sql & "                                US_CODE, "
            Sql = Sql & "                                RCD_EDITDATE "
            ' Only the "?" markers take parameters. Order, the dates and every amount are placed
            ' into the text as quoted literals that Oracle converts. The 15 parameters below
            ' therefore follow the markers alone: slno, modules, receipt no, bill slno, OU,
            ' counter, patient no, IP no, patient name, cancel, bill no, remarks, claim no,
            ' hospital and user.
            Sql = Sql & "  )   VALUES (?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.RecieptSlno, ""))
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.Modules, ""))
            Sql = Sql & "                                '" & _receiptDto.Order & "', "
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.ReciepNo, ""))
            Sql = Sql & "  to_date('" & _receiptDto.RecieptDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.BillSLNO, ""))
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.Oucode, ""))
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.CounterCode, ""))
            Sql = Sql & "                                '" & _receiptDto.NetAmount & "', "
            Sql = Sql & "                                '" & _receiptDto.WriteOff & "', "
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.PatientNo, ""))
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.IPNo, ""))
            Sql = Sql & "?, "
            ' The patient name is bound as an explicit VarChar parameter. Trim is called on it
            ' directly, so a Nothing name throws and rolls back the insert.
            Dim lparam As New OleDbParameter("?", OleDbType.VarChar)
            lparam.Value = _receiptDto.PatientName.Trim.Trim
            cmd.Parameters.Add(lparam)
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.CancelStatus, ""))
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.BillNo, ""))
            Sql = Sql & "  to_date('" & _receiptDto.BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
            Sql = Sql & "                                '" & _receiptDto.Discount & "', "
            ' The 12-hour "tt" text such as "02:05:09 PM" is what the 'hh12:mi:ss am' mask
            ' expects, which keeps afternoon times from landing in the morning.
            Sql = Sql & "  to_date('" & _receiptDto.EnterDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
            Sql = Sql & "                                '" & _receiptDto.RejectedAmount & "', "
            Sql = Sql & "                                '" & _receiptDto.ExtraAmount & "', "
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.Remarks, ""))
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(_receiptDto.ClaimNo, ""))
            Sql = Sql & "                                '" & _receiptDto.TDSAmount & "', "
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            Sql = Sql & "                                '" & _receiptDto.TDSPerc & "', "
            Sql = Sql & "                                ?, "
            cmd.Parameters.AddWithValue("?", If(CType(_receiptDto, DTO).UserCode, ""))
            Sql = Sql & "                                SYSDATE "
            Sql = Sql & "     ) "
            cmd.CommandText = Sql
            cmd.ExecuteNonQuery()
            ' These values are captured as text for the master and claim status updates that
            ' follow.
            RCC_NoS = _receiptDto.ReciepNo
            RCC_SLNoS = _receiptDto.RecieptSlno
            billslno = _receiptDto.BillSLNO
            rejectamt = _receiptDto.RejectedAmount
            settedamt = _receiptDto.NetAmount
            wrtamt = _receiptDto.WriteOff
            ' The master is read inside the transaction, after the detail insert, so its totals
            ' are the ones this insert builds on.
            Sql = "select nvl(RCN_AMOUNT,0)RCN_AMOUNT,nvl(RCN_DISPUT,0)RCN_DISPUT,nvl(RCN_DISCOUNT,0)RCN_DISCOUNT,nvl(RCD_PENDAMT,0)RCD_PENDAMT,nvl(RCN_ETCAMT,0)RCN_ETCAMT,nvl(RCN_TDS,0)RCN_TDS,NVL(RCN_CASH,0)RCN_CASH,NVL(RCN_CHK,0)RCN_CHK,NVL(RCN_DD,0)RCN_DD,NVL(RCN_CARD,0)RCN_CARD, NVL(RCN_NEFT,0)RCN_NEFT,nvl(RCN_BALAMT,0)RCN_BALAMT from RECPCOLLECTIONmast where RCC_SLNO=?"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(RCC_SLNoS, ""))
            cmd.CommandText = Sql
            Using odr As OleDbDataReader = cmd.ExecuteReader()
                DS.Load(odr)
                ' When no master row exists, every total stays 0 and the update below matches no
                ' row.
                If DS.Rows.Count > 0 Then
                    ' Val reads the leading number with "." as the decimal point and gives 0 for
                    ' empty text. Each total is the stored master value plus this item's value,
                    ' for example 800 + 200 = 1000.
                    amount1 = Val(DS.Rows(0)("RCN_AMOUNT").ToString) + Val(_receiptDto.NetAmount)
                    writeoff = Val(DS.Rows(0)("RCN_DISPUT").ToString) + Val(_receiptDto.WriteOff)
                    Discount = Val(DS.Rows(0)("RCN_DISCOUNT").ToString) + Val(_receiptDto.Discount)
                    Pendings = Val(DS.Rows(0)("RCD_PENDAMT").ToString) + Val(_receiptDto.RejectedAmount)
                    Extra = Val(DS.Rows(0)("RCN_ETCAMT").ToString) + Val(_receiptDto.ExtraAmount)
                    TDS = Val(DS.Rows(0)("RCN_TDS").ToString) + Val(_receiptDto.TDSAmount)
                    ' A nonzero stored balance is reduced by this item only. A balance of 300 with
                    ' net 200 and extra 50 becomes 50. CDbl is used for the net amount here and
                    ' throws on non-numeric text, which rolls back the insert.
                    If Val(DS.Rows(0)("RCN_BALAMT").ToString()) <> 0.0 Then
                        BAmount = Val(DS.Rows(0)("RCN_BALAMT").ToString()) - (CDbl(settedamt) + Val(_receiptDto.ExtraAmount))
                    Else
                        If Val(DS.Rows(0)("RCN_CASH").ToString()) <> 0.0 Then
                            BalanceAmount += Val(DS.Rows(0)("RCN_CASH").ToString())
                        End If
                        If Val(DS.Rows(0)("RCN_CHK").ToString()) <> 0.0 Then
                            BalanceAmount += Val(DS.Rows(0)("RCN_CHK").ToString())
                        End If
                        If Val(DS.Rows(0)("RCN_DD").ToString()) <> 0.0 Then
                            BalanceAmount += Val(DS.Rows(0)("RCN_DD").ToString())
                        End If
                        If Val(DS.Rows(0)("RCN_CARD").ToString()) <> 0.0 Then
                            BalanceAmount += Val(DS.Rows(0)("RCN_CARD").ToString())
                        End If
                        If Val(DS.Rows(0)("RCN_NEFT").ToString()) <> 0.0 Then
                            BalanceAmount += Val(DS.Rows(0)("RCN_NEFT").ToString())
                        End If
                        BAmount = BalanceAmount - (amount1 + Extra)
                    End If
                End If
                ' The totals go into the text as quoted literals. This update matches on both
                ' RC_NO and RCC_SLNO, while the read above used RCC_SLNO alone.
                Sql = "update RECPCOLLECTIONmast set RCN_AMOUNT='" & amount1 & "', RCN_DISPUT='" & writeoff & "', RCN_DISCOUNT='" & Discount & "', RCD_PENDAMT='" & Pendings & "',RCN_ETCAMT='" & Extra & "',RCN_TDS='" & TDS & "',RCN_BALAMT='" & BAmount & "' where RC_NO=? and RCC_SLNO=? "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(RCC_NoS, ""))
                cmd.Parameters.AddWithValue("?", If(RCC_SLNoS, ""))
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()

            End Using

            Sql = ""
            ' MAX returns one row even when nothing matches. Its null then goes through Val as 0,
            ' so Batchno becomes "0" and the update below targets sub number 0.
            Sql = "select MAX(INS_SUBNO)Batchno from INS_CLAIMSTATUS where INS_MAINSLNO=? and mh_code=? "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(billslno, ""))
            cmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            cmd.CommandText = Sql
            Using odr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            If dt.Rows.Count > 0 Then
                Batchno = Val(dt.Rows(0)("Batchno").ToString)
            End If
            Sql = ""
            ' The settled, written-off and rejected amounts replace the batch's values rather than
            ' adding to them. The batch number is a literal and the bill and hospital are markers,
            ' bound in that order.
            Sql = "update INS_CLAIMSTATUS set IND_WRITEOFFAMT='" & wrtamt & "', IND_SETTLEDAMT='" & settedamt & "', " & _
                            "IND_REJECTEDDAMT='" & rejectamt & "'" & _
                            "where  INS_SUBNO='" & Batchno & "' and INS_MAINSLNO=? and mh_code=? "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(billslno, ""))
            cmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            cmd.CommandText = Sql
            cmd.ExecuteNonQuery()
            ' Commit comes last, so the detail row, master totals and claim status are saved
            ' together or not at all.
            Trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    Public Function receiptorder(ByVal recieptslno As String) As String
        Dim appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Sql As String = ""
        Dim r As String = ""
        Dim Trans As OleDbTransaction
        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Sql = " select NVL(MAX(RCN_SL),0) + 1  from RECPCOLLECTIONDETL where RCC_SLNO=?  "
            cmd.Parameters.AddWithValue("?", If(recieptslno, ""))
            cmd.CommandText = Sql
            ' ExecuteScalar gives a numeric object that is parsed into a Long and then stored back
            ' into the String result.
            r = Long.Parse(cmd.ExecuteScalar)
            Return r
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
