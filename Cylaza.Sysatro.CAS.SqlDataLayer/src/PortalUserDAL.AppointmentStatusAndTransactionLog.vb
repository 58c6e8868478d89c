' Writes portal records (feedback, mobile-app call logs and appointment payment confirmations) by
' passing a lambda to OPBillDAL.SaveInTransaction, which supplies the OleDbCommand that all of a
' lambda's statements share. Because that one command is reused, parameters are cleared and
' re-added before each statement, in the order of its ? marks, since OleDb binds by position and
' ignores the @ names. The Boolean from SaveInTransaction decides whether the caller gets the DTO,
' carrying its generated serial, or Nothing. In UpdateAppointmentStatus the optional receipt is
' written before the booking update because the booking stores the receipt serial.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Saves a feedback given in the portal: the PFBMASTER row (next PFB_SLNO, set on the DTO) and
    ''' its PFBDETL rows, in one transaction, as PFeedBackDAL writes them. Nothing on failure.
    ''' </summary>
    Public Function InsertGeneralFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        ' InsertPfbMaster runs before InsertPfbDetails on the same command. With a null
        ' FeedBackList only the master row is written.
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PortalUserDAL", "InsertGeneralFeedBack", Sub(cmd As OleDbCommand)
            PFeedBackDAL.InsertPfbMaster(cmd, _pfDto)
            If _pfDto.FeedBackList IsNot Nothing Then
                PFeedBackDAL.InsertPfbDetails(cmd, _pfDto)
            End If
        End Sub)
        ' The caller gets Nothing whenever SaveInTransaction reports that the save did not
        ' succeed.
        Return If(bSaved, _pfDto, Nothing)
    End Function

    ''' <summary>
    ''' Logs one mobile-app API call in MOBAPPTRANSACTIONLOG with the next SLNO (set on the DTO)
    ''' and the server time. Nothing on failure.
    ''' </summary>
    Public Function InsertTransactionLog(ByVal _mobtrans As MobappTransactionLog) As MobappTransactionLog
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PortalUserDAL", "InsertTransactionLog", Sub(cmd As OleDbCommand)
            Dim strQuery As String = ""
            ' The next serial is one above the current maximum. On an empty table NVL(NULL,0)+1
            ' gives 1, and with a maximum SLNO of 41 it gives 42.
            cmd.CommandText = "SELECT NVL(MAX(SLNO),0)+1 FROM MOBAPPTRANSACTIONLOG"
            ' The serial is kept on the DTO as a string and turned back into a number by Val when
            ' it is bound below.
            _mobtrans.SLNO = CStr(cmd.ExecuteScalar())
            strQuery = "INSERT INTO MOBAPPTRANSACTIONLOG (SLNO,LOGDATE,APINAME,DESCRIPTION,US_CODE,DO_CODE,CLIENTOS,DEVICEID,MH_CODE,MODULENAME,"
            ' LOGDATE takes SYSDATE in the text and has no ? mark, so the parameter list below
            ' skips it and must follow the remaining columns in this order.
            strQuery = strQuery + "SUBMODULE,PUN_SLNO,APPID,DEVICENAME,APPVERSION,HEADERDATA,MEMBERID,PT_NO) VALUES (?,SYSDATE,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
            cmd.CommandText = strQuery
            With _mobtrans
                cmd.Parameters.AddWithValue("@SLNO", Val(.SLNO))
                ' Each If(x, "") binds an empty string in place of Nothing.
                cmd.Parameters.AddWithValue("@APINAME", If(.APINAME, ""))
                cmd.Parameters.AddWithValue("@DESCRIPTION", If(.DESCRIPTION, ""))
                cmd.Parameters.AddWithValue("@US_CODE", If(.US_CODE, ""))
                cmd.Parameters.AddWithValue("@DO_CODE", If(.DO_CODE, ""))
                cmd.Parameters.AddWithValue("@CLIENTOS", If(.CLIENTOS, ""))
                cmd.Parameters.AddWithValue("@DEVICEID", If(.DEVICEID, ""))
                cmd.Parameters.AddWithValue("@MH_CODE", If(.MH_CODE, ""))
                cmd.Parameters.AddWithValue("@MODULENAME", If(.MODULENAME, ""))
                cmd.Parameters.AddWithValue("@SUBMODULE", If(.SUBMODULE, ""))
                cmd.Parameters.AddWithValue("@PUN_SLNO", If(.PUNSLONO, ""))
                cmd.Parameters.AddWithValue("@APPID", If(.AppID, ""))
                cmd.Parameters.AddWithValue("@DEVICENAME", If(.DeviceName, ""))
                cmd.Parameters.AddWithValue("@APPVERSION", If(.AppVersion, ""))
                cmd.Parameters.AddWithValue("@HEADERDATA", If(.headerData, ""))
                cmd.Parameters.AddWithValue("@MEMBERID", If(.memberId, ""))
                cmd.Parameters.AddWithValue("@PT_NO", If(.ptNo, ""))
            End With
            cmd.ExecuteNonQuery()
        End Sub)
        Return If(bSaved, _mobtrans, Nothing)
    End Function

    ''' <summary>
    ''' Confirms a portal appointment after its online payment, in one transaction. When a
    ''' receipt is given it is written as AppointmentDAL.CreateAppointment writes one (RECEIPTMAST
    ''' with the net amount as the patient's payable, which GetReceiptDtl reads, and RECEIPTDETL,
    ''' serial from GEN_RPCSLNO, number from GEN_RPNO, FN_GETFINYEAR), and its
    ''' serial is stored on the booking. The ADVBOOKBLCK row (BK_SLNO, LH_CODE) gets the cancel
    ''' flag, the consultation-fee flag, the payment reference and key, and with sFrom "S"
    ''' PTC_CONFIRM 'Y'. A set renewal date renews the patient (PTD_RENW). False on failure.
    ''' </summary>
    Public Function UpdateAppointmentStatus(ByVal AppDto As PortalAppointmnetDTO, Optional ByVal PortalReceiptMastDto As PortalReceiptMastDTO = Nothing, Optional ByVal sFrom As String = "S") As Boolean
        ' mhCode is both the default hospital for the receipt and the LH_CODE key of the booking
        ' update. A null MultiHospitalCode becomes an empty string.
        Dim mhCode As String = If(AppDto.MultiHospitalCode, "")
        Return OPBillDAL.SaveInTransaction("PortalUserDAL", "UpdateAppointmentStatus", Sub(cmd As OleDbCommand)
            Dim strQuery As String = ""

            If PortalReceiptMastDto IsNot Nothing Then
                With PortalReceiptMastDto
                    ' The receipt's own hospital code and user code, read through the DTO type,
                    ' take precedence. The appointment's values fill in only when they are
                    ' Nothing.
                    Dim rcptMh As String = If(CType(PortalReceiptMastDto, DTO).MultiHospitalCode, mhCode)
                    Dim rcptUser As String = If(CType(PortalReceiptMastDto, DTO).UserCode, AppDto.UserCode)
                    ' The serial, receipt number and financial year are fetched before the insert
                    ' because RECEIPTMAST and every RECEIPTDETL row carry them. Keeping RpcSlno on
                    ' the receipt DTO lets the booking update read it later.
                    cmd.CommandText = "SELECT GEN_RPCSLNO(?,?) FROM DUAL"
                    cmd.Parameters.AddWithValue("@Year", DateTime.Now.Year.ToString())
                    cmd.Parameters.AddWithValue("@MhCode", rcptMh)
                    .RpcSlno = CStr(cmd.ExecuteScalar())
                    ' Without this clear, the two serial parameters would still be bound ahead of
                    ' GEN_RPNO's four, and the positions would shift.
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT GEN_RPNO(?,?,?,?) FROM DUAL"
                    cmd.Parameters.AddWithValue("@BlCode", If(.Blcode, ""))
                    cmd.Parameters.AddWithValue("@Cacr", If(.RpcCACR, ""))
                    cmd.Parameters.AddWithValue("@Patient", If(.RPCPATIENT, ""))
                    cmd.Parameters.AddWithValue("@MhCode", rcptMh)
                    .RpNo = CStr(cmd.ExecuteScalar())
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT FN_GETFINYEAR(SYSDATE) FROM DUAL"
                    .RPCFINYEAR = cmd.ExecuteScalar()

                    strQuery = "INSERT INTO RECEIPTMAST (RP_NO,BL_CODE,RPD_DATE,RPC_TYPE,RPC_SLNO,RPC_CACR,RPC_ENT,CN_CODE,SA_CODE,PT_NO,PTC_NAME,DO_CODE,"
                    strQuery = strQuery + "RPN_GROAMT,RPN_DISAMT,RPN_NETAMT,RPN_PTPAYABLE,RPN_CASH,RPN_CARD,RPN_COLLEDCASH,RPC_PATIENT,RPC_FINYEAR,US_CODE,MH_CODE,BKC_CODE,RPC_COLLUSCODE,RPD_COLLDATE) "
                    ' SYSDATE fills both RPD_DATE and RPD_COLLDATE, so neither has a parameter.
                    strQuery = strQuery + "VALUES (?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE)"
                    cmd.CommandText = strQuery
                    cmd.Parameters.AddWithValue("@RpNo", .RpNo)
                    cmd.Parameters.AddWithValue("@BlCode", If(.Blcode, ""))
                    cmd.Parameters.AddWithValue("@RpcType", If(.RpcType, ""))
                    cmd.Parameters.AddWithValue("@RpcSlno", .RpcSlno)
                    cmd.Parameters.AddWithValue("@RpcCacr", If(.RpcCACR, ""))
                    cmd.Parameters.AddWithValue("@RpcEnt", If(.RpcEnt, ""))
                    cmd.Parameters.AddWithValue("@CnCode", If(.CnCode, ""))
                    cmd.Parameters.AddWithValue("@SaCode", If(.Sacode, ""))
                    cmd.Parameters.AddWithValue("@PtNo", If(.PtNo, ""))
                    cmd.Parameters.AddWithValue("@PtName", If(.Ptname, ""))
                    cmd.Parameters.AddWithValue("@DoCode", If(.DO_CODE, ""))
                    cmd.Parameters.AddWithValue("@GroAmt", .RPMGROAMT)
                    cmd.Parameters.AddWithValue("@DisAmt", .RPNDISAMT)
                    cmd.Parameters.AddWithValue("@NetAmt", .RPNNETAMT)
                    cmd.Parameters.AddWithValue("@PtPayable", .RPNNETAMT)
                    cmd.Parameters.AddWithValue("@Cash", .RPNCASH)
                    cmd.Parameters.AddWithValue("@Card", .RPNCARD)
                    cmd.Parameters.AddWithValue("@Collected", .RPNCOLLECTED)
                    cmd.Parameters.AddWithValue("@Patient", If(.RPCPATIENT, ""))
                    cmd.Parameters.AddWithValue("@FinYear", .RPCFINYEAR)
                    ' The resolved user is recorded twice, as US_CODE and as the collecting user
                    ' RPC_COLLUSCODE.
                    cmd.Parameters.AddWithValue("@UsCode", If(rcptUser, ""))
                    cmd.Parameters.AddWithValue("@MhCode", rcptMh)
                    cmd.Parameters.AddWithValue("@BkcCode", If(.BKC_CODE, ""))
                    cmd.Parameters.AddWithValue("@CollUsCode", If(rcptUser, ""))
                    cmd.ExecuteNonQuery()

                    ' With a null LstDetlDto only the master row is written.
                    If .LstDetlDto IsNot Nothing Then
                        strQuery = "INSERT INTO RECEIPTDETL (RP_NO,BL_CODE,RPD_DATE,PT_NO,RPC_SLNO,RPC_CNT,RPC_CACR,RPC_CODE,DO_CODE,PD_CODE,RPC_PATIENT,"
                        strQuery = strQuery + "RPN_GROAMT,RPN_NETAMT,US_CODE,MH_CODE,RPN_DISPER,RPN_DISAMT) VALUES (?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                        For Each oRd As PortalReceiptDetlDTO In .LstDetlDto
                            ' Clearing at the top of each pass gives every detail row a fresh
                            ' list. All rows share the master's RpNo, RpcSlno, patient and
                            ' hospital.
                            cmd.Parameters.Clear()
                            cmd.CommandText = strQuery
                            cmd.Parameters.AddWithValue("@RpNo", .RpNo)
                            cmd.Parameters.AddWithValue("@BlCode", If(.Blcode, ""))
                            cmd.Parameters.AddWithValue("@PtNo", If(.PtNo, ""))
                            cmd.Parameters.AddWithValue("@RpcSlno", .RpcSlno)
                            cmd.Parameters.AddWithValue("@RpcCnt", If(oRd.RPC_CNT, ""))
                            cmd.Parameters.AddWithValue("@RpcCacr", If(oRd.RPC_CACR, ""))
                            cmd.Parameters.AddWithValue("@RpcCode", If(oRd.RPC_CODE, ""))
                            ' The line's doctor code wins. The receipt's DO_CODE fills in when it
                            ' is Nothing, and an empty string is used when both are Nothing.
                            cmd.Parameters.AddWithValue("@DoCode", If(If(oRd.DO_CODE, .DO_CODE), ""))
                            cmd.Parameters.AddWithValue("@PdCode", If(oRd.PD_CODE, ""))
                            cmd.Parameters.AddWithValue("@Patient", If(.RPCPATIENT, ""))
                            cmd.Parameters.AddWithValue("@GroAmt", oRd.RPN_GROAMT)
                            cmd.Parameters.AddWithValue("@NetAmt", oRd.RPN_NETAMT)
                            cmd.Parameters.AddWithValue("@UsCode", If(rcptUser, ""))
                            cmd.Parameters.AddWithValue("@MhCode", rcptMh)
                            cmd.Parameters.AddWithValue("@DisPer", oRd.RPN_DISPER)
                            cmd.Parameters.AddWithValue("@DisAmt", oRd.RPN_DISAMT)
                            cmd.ExecuteNonQuery()
                        Next
                    End If
                End With
            End If

            ' This removes the parameters left over from the receipt inserts, so the update's list
            ' starts at position one.
            cmd.Parameters.Clear()
            ' NVL(?,OPC_KEY) keeps the stored key whenever the bound value arrives as null.
            strQuery = "UPDATE ADVBOOKBLCK SET ADC_CANCEL=?,ADC_CONSULTFEE=?,ADC_PGTRANSID=?,OPC_KEY=NVL(?,OPC_KEY),ADV_EDDATE=SYSDATE"
            cmd.Parameters.AddWithValue("@AdcCancel", If(AppDto.ADCCANCEL, ""))
            ' A missing consultation-fee flag defaults to 'N', while the other text values default
            ' to empty.
            cmd.Parameters.AddWithValue("@ConsultFee", If(AppDto.ADCCONSULTFEE, "N"))
            cmd.Parameters.AddWithValue("@RefNumber", If(AppDto.RefNumber, ""))
            cmd.Parameters.AddWithValue("@OpcKey", If(AppDto.OpcKey, ""))
            ' The optional SET clauses are appended before WHERE, and their parameters are added
            ' at the same point. RpcSlno therefore sits between OpcKey and BkSlno. When sFrom is
            ' not "S", PTC_CONFIRM is left as it is.
            If PortalReceiptMastDto IsNot Nothing Then
                strQuery = strQuery + ",RPC_SLNO=?"
                cmd.Parameters.AddWithValue("@RpcSlno", PortalReceiptMastDto.RpcSlno)
            End If
            If sFrom = "S" Then
                strQuery = strQuery + ",PTC_CONFIRM='Y'"
            End If
            strQuery = strQuery + " WHERE BK_SLNO=? AND LH_CODE=?"
            ' Val reads the leading number of the string. For example, "12A" gives 12 and an empty
            ' string gives 0.
            cmd.Parameters.AddWithValue("@BkSlno", Val(AppDto.BkSlno))
            ' The booking is matched on the appointment's hospital code, even when the receipt
            ' used its own.
            cmd.Parameters.AddWithValue("@LhCode", mhCode)
            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()

            ' Date.MinValue means no renewal date was set. The patient is renewed only when both a
            ' date and a patient number are present.
            If AppDto.dRenewaldate <> Date.MinValue AndAlso Not String.IsNullOrEmpty(AppDto.PatientNumber) Then
                cmd.Parameters.Clear()
                ' Both right-hand sides see the row's old values, so PTD_OLDRNW receives the
                ' renewal date as it was before this statement.
                cmd.CommandText = "UPDATE PATIENT SET PTD_OLDRNW = PTD_RENW,PTD_RENW = ? WHERE PT_NO = ?"
                ' .Date drops the time of day, so a value at 14:30 is stored at midnight of the
                ' same day.
                cmd.Parameters.AddWithValue("@Renew", AppDto.dRenewaldate.Date)
                cmd.Parameters.AddWithValue("@PtNo", AppDto.PatientNumber)
                cmd.ExecuteNonQuery()
            End If
        End Sub)
    End Function
End Class
