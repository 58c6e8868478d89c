' Data-access routines for insurance receipt collection: saving receipt detail lines, editing one
' detail line, and loading counters, receipt lines, banks and swipe machines for lookups.
' InsertAllRecieptDetails writes every detail row, optionally updates claim status, then folds the
' new amounts into the receipt master row, all inside one OleDb transaction. Each method opens its
' own connection from AppSettings and disposes it in Finally. Several queries read the hospital
' code and the central-hospital flag from the ASP.NET session, so these methods need a live
' HttpContext with session state. On failure they log through AppSettings.SaveTextToFile and
' return Nothing or False instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Saves all receipt lines in ReceiptItemsList and updates the receipt master totals,
    ''' committing everything together or rolling everything back. Pass Type "T" to also write each
    ''' line's settled, write-off and rejected amounts onto the latest claim-status batch for its
    ''' bill. Returns True on commit and False after any exception.
    ''' </summary>
    Public Function InsertAllRecieptDetails(ByVal _receiptDto As InsuranceDto, Optional ByVal Type As String = "") As Boolean
        Dim exe As New AppSettings
        Dim trans As OleDbTransaction
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt1 As New DataTable
        Dim dr As OleDbDataReader
        Dim sqlstr As String = ""
        Dim RecieptNo As String = ""
        ' Val1 and Val4 to Val8 hold running totals of net, write-off, discount, rejected, extra
        ' and TDS amounts. They start with the new lines and then add the stored master values.
        ' Val3 adds up the master's payment-mode amounts.
        Dim Val1 As Double = 0
        Dim Val2 As Double = 0
        Dim Val3 As Double = 0
        Dim Val4 As Double = 0
        Dim Val5 As Double = 0
        Dim Val6 As Double = 0
        Dim Val7 As Double = 0
        Dim Val8 As Double = 0
        ' Receipt balance written to RCN_BALAMT. It stays 0 when no master row is found.
        Dim tempNO As Double = 0
        Dim RecieptSLNO As String = ""
        Dim BCC_CONTROL As String = ""
        Dim BATCHNo As String = ""
        Dim count As Integer

        Dim dt As New DataTable
        Try
            Try

                cnn.ConnectionString = exe.GetConnectionString
                cnn.Open()
                cmd.Connection = cnn
                ' Every insert and update below runs on this transaction, so a failure on any line
                ' leaves no partial receipt behind.
                trans = cnn.BeginTransaction()
                cmd.Transaction = trans

                ' Each line is inserted in list order. RecieptSLNO keeps the last line's serial,
                ' and that serial alone picks the master row updated after the loop.
                For Each dto As ReceiptDetailsDto In _receiptDto.ReceiptItemsList
                    RecieptSLNO = dto.RecieptSlno
                    ' OleDb placeholders are positional. The 26 question marks must match the
                    ' AddWithValue calls below one for one, and RCD_EDITDATE is filled by SYSDATE
                    ' rather than a parameter. Adding a column means adding its placeholder and
                    ' its parameter at the same position.
                    sqlstr = " INSERT INTO RECPCOLLECTIONDETL (RCC_SLNO, "
                    sqlstr = sqlstr & "                                MODULES, "
                    sqlstr = sqlstr & "                                RCN_SL, "
                    sqlstr = sqlstr & "                                RC_NO, "
                    sqlstr = sqlstr & "                                RCD_DATE, "
                    sqlstr = sqlstr & "                                MODULESLNO, "
                    sqlstr = sqlstr & "                                OU_CODE, "
                    sqlstr = sqlstr & "                                CN_CODE, "
                    sqlstr = sqlstr & "                                RCN_AMOUNT, "
                    sqlstr = sqlstr & "                                RCN_DISPUT, "
                    sqlstr = sqlstr & "                                PT_NO, "
                    sqlstr = sqlstr & "                                IP_NO, "
                    sqlstr = sqlstr & "                                PTC_PTNAME, "
                    sqlstr = sqlstr & "                                RCC_CANCEL, "
                    sqlstr = sqlstr & "                                BILLNO, "
                    sqlstr = sqlstr & "                                BILLDATE, "
                    sqlstr = sqlstr & "                                RDN_DISCOUNT, "
                    sqlstr = sqlstr & "                                RCD_ENTEREDDATE, "
                    sqlstr = sqlstr & "                                RCN_PENDAMT, "
                    sqlstr = sqlstr & "                                RCN_EXTAMT, "
                    sqlstr = sqlstr & "                                RCC_REMARKS, "
                    sqlstr = sqlstr & "                                RCC_CLAIMNO, "
                    sqlstr = sqlstr & "                                RSN_TDS, "
                    sqlstr = sqlstr & "                                MH_CODE, "
                    sqlstr = sqlstr & "                                RSN_TDSPER, "
                    sqlstr = sqlstr & "                                US_CODE, "
                    sqlstr = sqlstr & "                                RCD_EDITDATE "
                    sqlstr = sqlstr & "  )   VALUES (?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "  to_date(?,'dd/MM/yyyy'), "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                               ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "  to_date(?,'dd/MM/yyyy'), "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "  to_date(?,'dd/MM/yyyy hh12:mi:ss am'), "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                ?, "
                    sqlstr = sqlstr & "                                SYSDATE "
                    sqlstr = sqlstr & "     ) "

                    ' The one command object is reused for every statement in the transaction, so
                    ' parameters from the previous statement must be cleared first.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.RecieptSlno))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.Modules))
                    cmd.Parameters.AddWithValue("?", CStr(dto.Order))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.ReciepNo))
                    ' The date is sent as text in the exact pattern the matching to_date expects.
                    ' InvariantCulture keeps the slashes and digits independent of the server
                    ' culture.
                    cmd.Parameters.AddWithValue("?", dto.RecieptDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.BillSLNO))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.Oucode))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.CounterCode))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.NetAmount))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.WriteOff))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.PatientNo))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.IPNo))
                    ' Replace is called directly on PatientName, Remarks and ClaimNo, so these
                    ' must not be Nothing. A Nothing value throws and rolls back the whole batch.
                    cmd.Parameters.AddWithValue("?", dto.PatientName.Replace("'", ""))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.CancelStatus))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.BillNo))
                    cmd.Parameters.AddWithValue("?", dto.BillDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.Discount))
                    ' The hh:mm:ss tt pattern with InvariantCulture yields AM/PM, which matches
                    ' the 'hh12:mi:ss am' mask. For example, 14:05 becomes "02:05:00 PM".
                    cmd.Parameters.AddWithValue("?", dto.EnterDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.RejectedAmount))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.ExtraAmount))
                    cmd.Parameters.AddWithValue("?", dto.Remarks.Replace("'", ""))
                    cmd.Parameters.AddWithValue("?", dto.ClaimNo.Replace("'", ""))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.TDSAmount))
                    ' MH_CODE comes from the session's HoCode, not from the DTO. A missing session
                    ' entry throws here.
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.TDSPerc))
                    cmd.Parameters.AddWithValue("?", ToParameterText(dto.UserCode))
                    cmd.CommandText = sqlstr
                    cmd.ExecuteNonQuery()

                    RecieptNo = dto.ReciepNo
                    ' Val reads the leading number of the text and gives 0 for empty or
                    ' non-numeric input, so a blank amount adds nothing to the totals.
                    Val1 = Val1 + Val(dto.NetAmount)
                    Val4 = Val4 + Val(dto.WriteOff)
                    Val5 = Val5 + Val(dto.Discount)
                    Val6 = Val6 + Val(dto.RejectedAmount)
                    Val7 = Val7 + Val(dto.ExtraAmount)
                    Val8 = Val8 + Val(dto.TDSAmount)
                    ' Claim-status work happens only for Type "T". It uses the same transaction,
                    ' so it commits or rolls back with the receipt lines.
                    If Type = "T" Then
                        sqlstr = ""
                        ' MAX without GROUP BY always returns one row. When no claim row matches,
                        ' that row holds NULL.
                        sqlstr = "select MAX(INS_SUBNO)Batchno from INS_CLAIMSTATUS where INS_MAINSLNO=? and mh_code=? "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", ToParameterText(dto.BillSLNO))
                        cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                        cmd.CommandText = sqlstr
                        Using dr1 As OleDbDataReader = cmd.ExecuteReader
                            dt.Clear()
                            dt.Load(dr1)
                        End Using
                        If dt.Rows.Count > 0 Then
                            ' A NULL maximum becomes empty text, Val turns it into 0, and BATCHNo
                            ' becomes "0". The update below then targets sub-number 0.
                            BATCHNo = Val(dt.Rows(0).Item("Batchno").ToString())
                        End If
                        sqlstr = ""
                        ' Only the newest sub-number for the bill and hospital is updated. Earlier
                        ' batches keep their amounts.
                        sqlstr = "update INS_CLAIMSTATUS set IND_WRITEOFFAMT=?, IND_SETTLEDAMT=?, IND_REJECTEDDAMT=? where  INS_SUBNO=? and INS_MAINSLNO=? and mh_code=? "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", ToParameterText(dto.WriteOff))
                        cmd.Parameters.AddWithValue("?", ToParameterText(dto.NetAmount))
                        cmd.Parameters.AddWithValue("?", ToParameterText(dto.RejectedAmount))
                        cmd.Parameters.AddWithValue("?", ToParameterText(BATCHNo))
                        cmd.Parameters.AddWithValue("?", ToParameterText(dto.BillSLNO))
                        cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                        cmd.CommandText = sqlstr
                        cmd.ExecuteNonQuery()
                    End If
                Next
                ' Reads the existing master totals and payment-mode amounts, with NULLs turned
                ' into 0 by nvl so Val never sees DBNull text.
                sqlstr = "select nvl(RCN_AMOUNT,0)RCN_AMOUNT,nvl(RCN_DISPUT,0)RCN_DISPUT,nvl(RCN_DISCOUNT,0)RCN_DISCOUNT,nvl(RCD_PENDAMT,0)RCD_PENDAMT,nvl(RCN_ETCAMT,0)RCN_ETCAMT,nvl(RCN_TDS,0)RCN_TDS,NVL(RCN_CASH,0)RCN_CASH,NVL(RCN_CHK,0)RCN_CHK,NVL(RCN_DD,0)RCN_DD,NVL(RCN_CARD,0)RCN_CARD, NVL(RCN_NEFT,0)RCN_NEFT,nvl(RCN_BALAMT,0)RCN_BALAMT from RECPCOLLECTIONmast where RCC_SLNO=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ToParameterText(RecieptSLNO))
                cmd.CommandText = sqlstr
                Using dr2 As OleDbDataReader = cmd.ExecuteReader
                    dt1.Load(dr2)
                End Using
                ' With no master row, the totals written back are just the sums of the new lines,
                ' and the balance stays 0.
                If dt1.Rows.Count > 0 Then
                    Val1 = Val1 + Val(dt1.Rows(0).Item("RCN_AMOUNT").ToString())
                    Val4 = Val4 + Val(dt1.Rows(0).Item("RCN_DISPUT").ToString())
                    Val5 = Val5 + Val(dt1.Rows(0).Item("RCN_DISCOUNT").ToString())
                    Val6 = Val6 + Val(dt1.Rows(0).Item("RCD_PENDAMT").ToString())
                    Val7 = Val7 + Val(dt1.Rows(0).Item("RCN_ETCAMT").ToString())
                    Val8 = Val8 + Val(dt1.Rows(0).Item("RCN_TDS").ToString())
                    ' Val3 is the amount actually paid: cash, cheque, DD, card and NEFT together.
                    Val3 = Val3 + Val(dt1.Rows(0).Item("RCN_CASH").ToString())
                    Val3 = Val3 + Val(dt1.Rows(0).Item("RCN_CHK").ToString())
                    Val3 = Val3 + Val(dt1.Rows(0).Item("RCN_DD").ToString())
                    Val3 = Val3 + Val(dt1.Rows(0).Item("RCN_CARD").ToString())
                    Val3 = Val3 + Val(dt1.Rows(0).Item("RCN_NEFT").ToString())
                    ' The balance is paid minus net minus extra. Example: new lines net 1000 and
                    ' 500, master net 200 and extra 50, cash 1500 and cheque 300. Then Val1 is
                    ' 1700, Val7 is 50, Val3 is 1800, and tempNO is 1800 - 1750 = 50.
                    tempNO = Val3 - (Val1 + Val7)
                End If
                ' The master is overwritten with the combined totals, so the previously stored
                ' values were already added into Val1 to Val8 above. The read must stay before
                ' this update.
                sqlstr = "update RECPCOLLECTIONmast set RCN_AMOUNT=?, RCN_DISPUT=?, RCN_DISCOUNT=?, RCD_PENDAMT=?,RCN_ETCAMT=?,RCN_TDS=?,RCN_BALAMT=? where RCC_SLNO=? "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", CStr(Val1))
                cmd.Parameters.AddWithValue("?", CStr(Val4))
                cmd.Parameters.AddWithValue("?", CStr(Val5))
                cmd.Parameters.AddWithValue("?", CStr(Val6))
                cmd.Parameters.AddWithValue("?", CStr(Val7))
                cmd.Parameters.AddWithValue("?", CStr(Val8))
                cmd.Parameters.AddWithValue("?", CStr(tempNO))
                cmd.Parameters.AddWithValue("?", ToParameterText(RecieptSLNO))
                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()
                ' The commit happens only after the master update succeeds, so lines and totals
                ' always change together.
                trans.Commit()
                cnn.Close()

                Return True

            Catch ex As Exception
                'handle exception
                If trans IsNot Nothing Then trans.Rollback()
                ' After rollback and logging, control leaves the Try without a Return, so the
                ' function gives the Boolean default, False.
                exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

        Finally
            ' The connection is disposed whether the work committed, rolled back or failed before
            ' opening.
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns a possibly Nothing parameter value into text. Nothing becomes "" and anything else
    ''' goes through CStr, so AddWithValue never receives Nothing.
    ''' </summary>
    Private Shared Function ToParameterText(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return CStr(value)
    End Function
    ''' <summary>
    ''' Returns active counters (CNC_STATUS 'Y') for the given hospital code, including their linked
    ''' codes. Returns Nothing after logging if the query fails.
    ''' </summary>
    Public Function GetCounters(ByVal MhCode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim exe As New AppSettings
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            cnn.ConnectionString = exe.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            strSQL = "   SELECT  OPCOUNTER.CN_CODE ,   "
            strSQL = strSQL & "         OPCOUNTER.CNC_DESC , "
            strSQL = strSQL & "           OPCOUNTER.CNC_ALIAS ,     "
            strSQL = strSQL & "       OPCOUNTER.CNC_STATUS ,       "
            strSQL = strSQL & "     OPCOUNTER.US_CODE     , "
            strSQL = strSQL & "        opcounter.ct_Code, opcounter.bl_code, opcounter.pc_code "
            strSQL = strSQL & "        FROM OPCOUNTER       "
            strSQL = strSQL & "        WHERE ( OPCOUNTER.CNC_STATUS = 'Y' and OPC_MHCODE=? )   "
            ' A Nothing hospital code is sent as empty text rather than as a null parameter.
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))

            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                    ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the saved receipt lines for one bill serial and module, numbered 1, 2, 3 and so on in
    ''' RCC_SLNO order. Returns Nothing after logging on failure.
    ''' </summary>
    Public Function GetRecieptsbyBillNo(ByVal BillSlNo As String, ByVal modules As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim exe As New AppSettings
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            cnn.ConnectionString = exe.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            ' The session flag decides whether results are limited to the current hospital. It is
            ' compared with "Y" below, and any other value, including a missing entry, skips that
            ' filter.
            Dim _Central As Object = HttpContext.Current.Session("CentralHospital")
            strSQL = " SELECT R.RCC_SLNO, "
            strSQL = strSQL & "       CUSTOMER.CUC_NAME, ROW_NUMBER() OVER (ORDER BY R.RCC_SLNO) SLNO, "
            strSQL = strSQL & "       R.MODULES, "
            strSQL = strSQL & "       R.RCN_SL, "
            strSQL = strSQL & "       R.RC_NO, "
            strSQL = strSQL & "       TO_CHAR(R.RCD_DATE,'dd/mm/yyyy') RCD_DATE, "
            strSQL = strSQL & "       R.CN_CODE, "
            strSQL = strSQL & "       R.RCN_AMOUNT, "
            strSQL = strSQL & "       R.RCN_DISPUT, "
            strSQL = strSQL & "       R.RDN_DISCOUNT, "
            strSQL = strSQL & "       TO_CHAR(R.RCD_ENTEREDDATE,'dd/mm/yyyy') RCD_ENTEREDDATE, "
            strSQL = strSQL & "       R.PT_NO, "
            strSQL = strSQL & "       R.IP_NO, "
            strSQL = strSQL & "       R.PTC_PTNAME, "
            strSQL = strSQL & "       R.BILLNO, "
            ' Builds a display name from the salutation alias with its dots removed, then one dot,
            ' then the name, title-cased by INITCAP. Example: alias "Mr." and name "PATIENT NAME"
            ' give "Mr.Patient Name".
            strSQL = strSQL & " INITCAP(replace(SALUTATION.SAC_ALIAS,'.','') || '.' || R.PTC_PTNAME) PTC_NAME,"
            strSQL = strSQL & "       TO_CHAR(R.BILLDATE,'dd/mm/yyyy') BILLDATE, "
            strSQL = strSQL & "       R.RCC_REMARKS, "
            strSQL = strSQL & "       R.RCC_CLAIMNO "
            ' CUSTOMER is an inner join, so lines whose counter code has no customer are dropped.
            ' PATIENT and SALUTATION use Oracle (+) outer joins, so lines without a patient record
            ' still appear.
            strSQL = strSQL & "  FROM RECPCOLLECTIONDETL R, CUSTOMER,SALUTATION,pATIENT "
            strSQL = strSQL & " WHERE     R.CN_CODE = CUSTOMER.CU_CODE "
            strSQL = strSQL & " AND     pATIENT.PT_NO (+)=R.PT_NO "
            strSQL = strSQL & " AND     SALUTATION.SA_CODE (+)=pATIENT.SA_CODE "
            strSQL = strSQL & "       AND moduleslno = ? "
            cmd.Parameters.AddWithValue("?", If(BillSlNo, ""))
            ' The optional MH_CODE placeholder sits between the bill serial and the module
            ' placeholders. Its parameter is added at the same point so positional binding stays
            ' aligned.
            If _Central = "Y" Then
                strSQL = strSQL & "      AND MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSQL = strSQL & "       AND MODULES = ? ORDER BY RCC_SLNO "
            cmd.Parameters.AddWithValue("?", If(modules, ""))
            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                    ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes the amount, disputed amount and remarks of one receipt line, matched by receipt
    ''' serial, line order and the session hospital code. Only the detail row changes; the master
    ''' totals written by InsertAllRecieptDetails are left as they are. Returns True on commit and
    ''' False after rollback.
    ''' </summary>
    Public Function UpdateRecieptDetails(ByVal _receiptDto As ReceiptDetailsDto) As Boolean
        Dim exe As New AppSettings
        Dim trans As OleDbTransaction
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSQL As String = ""
        Dim BCC_CONTROL As String = ""
        Try
            Try

                cnn.ConnectionString = exe.GetConnectionString
                cnn.Open()
                cmd.Connection = cnn
                trans = cnn.BeginTransaction()
                cmd.Transaction = trans

                strSQL = " UPDATE RECPCOLLECTIONDETL "
                strSQL = strSQL & "   SET RCN_AMOUNT = ?, "
                ' RCN_DISPUT is filled from the DTO's RejectedAmount, and RCN_AMOUNT from
                ' NetAmount.
                strSQL = strSQL & " RCN_DISPUT = ?, RCC_REMARKS = ? "
                strSQL = strSQL & " WHERE RCC_SLNO = ? AND RCN_SL = ? "
                strSQL = strSQL & "      AND MH_CODE=? "
                cmd.Parameters.AddWithValue("?", CStr(_receiptDto.NetAmount))
                cmd.Parameters.AddWithValue("?", CStr(_receiptDto.RejectedAmount))
                cmd.Parameters.AddWithValue("?", If(_receiptDto.Remarks, ""))
                cmd.Parameters.AddWithValue("?", If(_receiptDto.RecieptSlno, ""))
                ' Order identifies the line within the receipt, as RCN_SL did when the line was
                ' inserted.
                cmd.Parameters.AddWithValue("?", CStr(_receiptDto.Order))
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
                trans.Commit()
                cnn.Close()
                Return True

            Catch ex As Exception
                'handle exception
                If trans IsNot Nothing Then trans.Rollback()
                ' After rollback and logging, execution falls out of the Try without a Return, so
                ' the result is False.
                exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns every active bank (BKC_STATUS 'Y') sorted by description, regardless of hospital.
    ''' Returns Nothing after logging on failure.
    ''' </summary>
    Public Function GetBanks() As DataTable
        Dim exe As New AppSettings
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strErrMessage As String = ""
        Dim sqlstr As String = ""

        Try
            cnn.ConnectionString = exe.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            sqlstr = " SELECT BKC_CODE,BKC_DESC "
            sqlstr = sqlstr & "  FROM BANKMAST "
            sqlstr = sqlstr & " WHERE BKC_STATUS = 'Y' ORDER BY BKC_DESC "
            cmd.CommandText = sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception

            exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
           ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active banks sorted by description. The hospital filter applies only when the
    ''' session marks this as a central hospital; otherwise the result matches GetBanks.
    ''' </summary>
    Public Function GetBanksByMH_CODE(ByVal MHCode As String) As DataTable
        Dim exe As New AppSettings
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strErrMessage As String = ""
        Dim sqlstr As String = ""

        Try
            cnn.ConnectionString = exe.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            Dim _Central As Object = HttpContext.Current.Session("CentralHospital")
            sqlstr = " SELECT BKC_CODE,BKC_DESC "
            sqlstr = sqlstr & "  FROM BANKMAST "
            sqlstr = sqlstr & " WHERE BKC_STATUS = 'Y' "
            ' The MHCode parameter is added only together with its placeholder, so for non-central
            ' sessions the command carries no parameters.
            If _Central = "Y" Then
                sqlstr = sqlstr & " and BKC_MHCODE=? "
                cmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            sqlstr = sqlstr & " ORDER BY BKC_DESC "
            cmd.CommandText = sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception

            exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
           ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active swipe machines for the session hospital. Returns Nothing after logging on
    ''' failure.
    ''' </summary>
    Public Function GetSwipemachines() As DataTable
        Dim exe As New AppSettings
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strErrMessage As String = ""
        Dim sqlstr As String = ""

        Try
            cnn.ConnectionString = exe.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            ' The key column packs bank code and machine code as "bank,machine", so one selected
            ' value carries both. For example, bank B1 and machine S3 give "B1,S3", which a caller
            ' splits on the comma. A NULL status counts as inactive through Nvl.
            sqlstr = "Select Bkc_Code||','||Sw_Code Sw_Code,Swc_Desc " & _
                                          "From Swipemachines " & _
                                          "Where Nvl(Swc_Status,'N') = 'Y' " & _
                                          "And Mh_Code = ?"
            ' Convert.ToString turns a missing HoCode entry into empty text instead of throwing.
            ' With no hospital code, the result is an empty table rather than an error.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            cmd.CommandText = sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            exe.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
         System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()

        End Try
    End Function

End Class
