' Queues a discharge-bill-ready SMS, lists and records re-admission approvals, and saves, lists
' and cancels payment requests. Each method opens its own OleDb connection from the AppSettings
' connection string and disposes it in Finally. On an exception it logs through SaveTextToFile and
' returns a sentinel instead of throwing: Nothing, False or an empty string. SQL uses positional
' "?" placeholders, so AddWithValue calls must follow the order in which placeholders appear in
' the text. Several methods read HttpContext.Current for session values or for the logged URL, so
' they must run inside a web request.
Imports System.Data
Imports System.Data.OleDb
Imports System.Security
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IPAdmissionDAL

#Region "To Send SMS When Discharge Bill Ready "
    ''' <summary>
    ''' to send a SMS to patient when bill is ready
    ''' </summary>
    Public Function SendSMSWhenDisBillReady(ByVal DMCSLNO As String) As String
        ' Callers get the string "True" when the message is queued, "False" when no discharge-billed
        ' patient matches or the patient has no mobile number, and Nothing when any step throws.
        Dim sMobileNo As String, sPatName As String, strjsondata As String, sAmt As Double, blnRet As String
        Dim objSettings As New AppSettings, nSMSCount As Integer
        Dim objHos As HospitalDAL, objCrit As Criteria, objHosDto As HospitalDto
        Dim oCn As New OleDbConnection, cn As New OleDbCommand
        Dim HoShortName As String = objSettings.GetHospitalShortName, dt As New DataTable, dtPatdet As New DataTable
        Dim sRemarks As String = "", sMsg As String, nDecimal As Integer = 2
        Dim objDis As New IpDischargeBillDAL
        Dim sqlQuery As String
        Dim objHosCri As New Criteria
        objHosDto = New HospitalDto
        objHos = New HospitalDAL

        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cn.Connection = oCn

            'To Get Hospital Decimal
            objHosDto = objHos.GetHospital(objHosCri)(0)
            ' Takes the hospital's decimal setting from the first row of GetHospital and uses it
            ' as the number of decimals in the SMS amount; for example, a HospitalDecimal of "2"
            ' gives 2.
            nDecimal = Convert.ToInt32(Convert.ToDecimal(objHosDto.HospitalDecimal))
            ' Only the first discharge-billed row for this DMCSLNO is used. It supplies the mobile
            ' number, name, SMS count and payable amount.
            dtPatdet = GetDischargebilledPatients("", "", Nothing, DMCSLNO)
            If Not IsNothing(dtPatdet) And dtPatdet.Rows.Count > 0 Then
                If Not IsDBNull(dtPatdet.Rows(0)("PTC_MOBILE")) Then
                    sMobileNo = dtPatdet.Rows(0)("PTC_MOBILE").ToString
                    sPatName = dtPatdet.Rows(0)("PatName").ToString
                Else
                    ' A Boolean returned from this String function becomes the text "False", which
                    ' is the same value returned when no patient row is found.
                    Return False
                End If
                ' The existing count is kept so it can be incremented and written back after the
                ' message is queued.
                nSMSCount = dtPatdet.Rows(0)("SMSCOUNT").ToString
                ' A null PTPAYABLE leaves sAmt at 0, so the message then shows only the absolute
                ' discount.
                If Not IsDBNull(dtPatdet.Rows(0)("PTPAYABLE")) Then
                    sAmt = dtPatdet.Rows(0)("PTPAYABLE")
                End If
            Else
                Return False
            End If

            Dim dtReceipt As New DataTable
            ' The receipt discount comes only from the first row of GetReceiptdetails and stays 0
            ' when there is no row or the value is null.
            dtReceipt = objDis.GetReceiptdetails(DMCSLNO, "")
            Dim dbDiscount As Double = 0
            If dtReceipt.Rows.Count > 0 Then
                If Not IsDBNull(dtReceipt.Rows(0)("Discount")) Then
                    dbDiscount = dtReceipt.Rows(0)("Discount")
                End If
            End If
            ' Payable 1500.456 with discount 200 and nDecimal 2 gives Abs(1300.456), formatted
            ' without digit grouping as "1300.46" and then stored back as 1300.46. Math.Abs keeps
            ' the amount positive when the discount exceeds the payable amount: 100 payable less
            ' 150 discount gives 50.
            Dim dbAmt As Double = FormatNumber(Math.Abs(sAmt - dbDiscount), nDecimal, , , TriState.False)


            ' When the configured short name is blank, falls back to the hospital name from the
            ' Hospital table in INITCAP form, taken from the first row ExecuteScalar returns.
            If HoShortName.Trim.Length = 0 Then
                Dim sqlHos As String = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                cn.CommandText = sqlHos
                HoShortName = cn.ExecuteScalar()
                HoShortName = HoShortName.Trim
            End If


            ' COUNT with MAX always yields exactly one row. NCount shows whether an active ('Y')
            ' service parameter exists for this SMS option, and MAX(sp_remarks) supplies its
            ' template text.
            sqlQuery = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            sqlQuery += "from serviceparam,modules "
            sqlQuery += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            sqlQuery += "and MOC_OPTION='MSS' and MOC_DESC='SMS WHEN DISCHARGE BILL READY'"
            cn.CommandText = sqlQuery
            Using dr As OleDbDataReader = cn.ExecuteReader()
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then
                ' With no active parameter, the template is set blank so the built-in default text
                ' below is used.
                If dt.Rows(0)("NCount") > 0 Then
                    sMsg = dt.Rows(0)("SMSTemplate").ToString.Trim
                Else
                    sMsg = ""
                End If
            End If
            If sMsg.Trim.Length = 0 Then
                ' The default text uses the same placeholders as a configured template: <PATIENT>,
                ' <AMOUNT> and </n> for a line break.
                sMsg = "Dear <PATIENT>,</n> Your discharge bill is ready for an amount of Rs. <AMOUNT>.</n>Please pay the bill in counter ."
            End If

            ' Replace is case-sensitive here, so only the upper and lower spellings listed are
            ' substituted. For example, "Dear <PATIENT>,</n>" becomes "Dear Ravi," followed by a
            ' line feed.
            sMsg = Replace(sMsg, "<PATIENT>", sPatName)
            sMsg = Replace(sMsg, "<patient>", sPatName)
            ' dbAmt is turned into text using the current culture's number format.
            sMsg = Replace(sMsg, "<AMOUNT>", dbAmt)
            sMsg = Replace(sMsg, "</N>", vbLf)
            sMsg = Replace(sMsg, "</n>", vbLf)
            ' Builds the JSON payload by hand. The name goes through AppointmentDAL.JsonEscape so
            ' quotes in it cannot break the object, and the amount is written as a quoted string.
            Dim sjson = ""
            sjson = "{"
            sjson = sjson & """PatientName"" : """ & AppointmentDAL.JsonEscape(sPatName) & ""","
            sjson = sjson & """Amount"" : """ & dbAmt & """"
            sjson = sjson & "}"
            ' Queues the message as a smscommon row with SMSFLAG 'N' and module code 'LRVER'. The
            ' three parameters below must stay in the order mobile, message, JSON.
            sqlQuery = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,SMC_JSONDATA ) "
            sqlQuery = sqlQuery & " Values (?, ?,'N',SYSDATE,'LRVER','SMS WHEN DISCHARGE BILL READY',?) "
            cn.CommandText = sqlQuery
            cn.Parameters.AddWithValue("?", If(sMobileNo, ""))
            cn.Parameters.AddWithValue("?", If(sMsg, ""))
            cn.Parameters.AddWithValue("?", If(sjson, ""))
            cn.ExecuteNonQuery()
            ' Clears the parameters before reusing the command, because the next statement has a
            ' single placeholder and would otherwise receive the three old values first.
            cn.Parameters.Clear()
            nSMSCount += 1
            ' Stores the incremented count so DMN_BILLREADYSMSCNT grows by one each time this
            ' method reaches this point for the bill.
            sqlQuery = " update disbillmast set DMN_BILLREADYSMSCNT=" & nSMSCount & " where dmc_slno=? "
            cn.CommandText = sqlQuery
            cn.Parameters.AddWithValue("?", If(DMCSLNO, ""))
            cn.ExecuteNonQuery()
            cn.Parameters.Clear()
            ' Becomes the text "True" because the function returns a String.
            Return True
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned on any failure, which callers can tell apart from "False".
            Return Nothing
        Finally
            cn.Dispose()
            oCn.Dispose()
        End Try
    End Function

#End Region

#Region "Re-admission Approval"
    ''' <summary>
    ''' Returns re-admission requests joined to the earlier admission, the discharging doctor, the
    ''' salutation and the bed, ordered by RI_SLNO. Each filter is optional and appends its
    ''' placeholder and parameter together, so the order stays matched. Returns Nothing on error.
    ''' </summary>
    Public Function GetReapprovalDetails(Optional ByVal PatientNo As String = "", Optional ByVal IPNo As String = "", Optional ByVal status As String = "",
                                         Optional ByVal FromDate As Date = Nothing, Optional ByVal Todate As Date = Nothing) As DataTable
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cn As New OleDbCommand
        Dim dt As DataTable
        Dim sqlQuery As String = ""
        dt = New DataTable
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cn.Connection = oCn
            sqlQuery = "      select RI_SLNO,"
            sqlQuery += "        RIC_PTNO,"
            sqlQuery += "   RIC_PREIPNO,"
            sqlQuery += "   RID_PREADMNDATE,"
            sqlQuery += "   RID_PREDISDATE,"
            sqlQuery += "   RIC_PREDISDOCODE,"
            sqlQuery += "   RIC_PREDISFROM,"
            sqlQuery += "   RID_REQDATE,"
            sqlQuery += "   RIC_REQREASON,"
            sqlQuery += "   RIC_REQUSCODE,"
            sqlQuery += "   RIC_STATUS,"
            sqlQuery += "   RIC_ARUSCODE,"
            ' Strips dots from the salutation alias before adding ". ", so "Mr." and "Mr" both
            ' become "Mr. " ahead of the name, with INITCAP applied to the result.
            sqlQuery += "   RID_ARDATETIME,initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) ptname,DOC_NAME,BDC_NO,"
            sqlQuery += "   RIC_ARREASON FROM REIPAPPROVAL ,IPADMISS,DOCTOR,SALUTATION,BED"
            sqlQuery += "    WHERE RIC_PREIPNO = IPADMISS.IP_NO"
            sqlQuery += "     AND RIC_PREDISDOCODE=DOCTOR.DO_CODE"
            ' Only the salutation join is outer (+), so a patient without a salutation still
            ' appears. Rows lacking a matching doctor or bed are dropped.
            sqlQuery += "     AND IPADMISS.SA_CODE=SALUTATION.SA_CODE(+)"
            sqlQuery += "     AND IPADMISS.BD_CODE=BED.BD_CODE"
            If PatientNo.Length > 0 Then
                sqlQuery = sqlQuery + " AND RIC_PTNO= ? "
                cn.Parameters.AddWithValue("?", PatientNo)
            End If

            If IPNo.Length > 0 Then
                sqlQuery = sqlQuery + " AND RIC_PREIPNO=? "
                cn.Parameters.AddWithValue("?", IPNo)
            End If
            If status.Length > 0 Then
                sqlQuery = sqlQuery + " AND  RIC_STATUS=? "
                cn.Parameters.AddWithValue("?", status)
            End If
            ' An unset Date equals Nothing (DateTime.MinValue). The range is applied only when
            ' both dates are set and covers whole days, from 00:00:00 on FromDate to 23:59:59 on
            ' Todate.
            If FromDate <> Nothing And Todate <> Nothing Then
                sqlQuery = sqlQuery + " AND RID_REQDATE BETWEEN TO_DATE('" + FromDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sqlQuery = sqlQuery + "  AND TO_DATE('" + Todate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If


            sqlQuery += " ORDER BY RI_SLNO"

            cn.CommandText = sqlQuery

            Using dr As OleDbDataReader = cn.ExecuteReader()
                dt.Load(dr)
            End Using
            oCn.Close()
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Dispose()
            oCn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records the approval decision, the reason, the session user and the time for one request,
    ''' optionally also requiring the earlier IP number. Parameters are added in the same order as
    ''' the placeholders in the final statement: reason, user, status, RI_SLNO, then IPNo.
    ''' </summary>
    Public Function SaveReAdmissionApproval(ByVal RI_SLNO As Integer, ByVal Reason As String, ByVal Status As String, Optional ByVal IPNo As String = "") As Boolean
        Dim objSettings As New AppSettings
        Dim cn As New OleDb.OleDbCommand, oCn As New OleDb.OleDbConnection, sQuery As String = ""
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cn.Connection = oCn
            sQuery = "UPDATE REIPAPPROVAL SET RIC_ARREASON=?,RIC_ARUSCODE=?,"
            cn.Parameters.AddWithValue("?", Reason)
            cn.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("usercode"), ""))
            sQuery = sQuery & " RIC_STATUS=?, RID_ARDATETIME=SYSDATE " & " WHERE RI_SLNO=?"
            cn.Parameters.AddWithValue("?", If(Status, ""))
            cn.Parameters.AddWithValue("?", RI_SLNO.ToString)
            If IPNo.Length > 0 Then
                sQuery += " AND RIC_PREIPNO=?"
                cn.Parameters.AddWithValue("?", IPNo)
            End If
            cn.CommandText = sQuery
            ' ExecuteNonQuery returns the affected row count. Any nonzero count converts to True,
            ' so False means no row matched RI_SLNO (and IPNo).
            If cn.ExecuteNonQuery Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCn.Dispose()
        End Try
    End Function

#End Region

#Region "Payment Request"
    ''' <summary>
    ''' An empty ReqSlno inserts a new payment request under a newly generated key. Any other value
    ''' updates that existing request. Both paths also point the IP admission at the request when an
    ''' IP number is given, all within one transaction. Returns the key on success or an empty
    ''' string after a rollback.
    ''' </summary>
    Public Function SavePaymentRequest(ByVal _Payreq As PaymentRequestDto, ByVal ReqSlno As String) As String
        Dim dtTemp As DataTable, Sqlstr As String = "", objSettings As New AppSettings, cn As New OleDbCommand, oCn As New OleDbConnection
        Dim objOledbTrans As OleDbTransaction = Nothing
        dtTemp = New DataTable
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cn.Connection = oCn
            objOledbTrans = oCn.BeginTransaction()
            cn.Transaction = objOledbTrans

            If ReqSlno = "" Then

                ' The key is sysdate as 14 digits (yyyymmddhhmiss, using the 12-hour hh) followed
                ' by a random six-digit number, giving a 20-digit value. It is placed in the
                ' INSERT as an unquoted numeric literal.
                Sqlstr = "Select to_char(sysdate,'yyyymmddhhmiss') || round(dbms_random.value(100000,999999),0) from dual"
                cn.CommandText = Sqlstr
                ReqSlno = cn.ExecuteScalar() & ""
                Sqlstr = "INSERT INTO PAYMENTREQUEST (PRC_KEY,PRD_DATE,PRN_REQAMOUNT,PRC_REQTYPE,PT_NO,IP_NO,PRC_REMARKS,MH_CODE,"
                Sqlstr = Sqlstr & "US_CODE,BK_SLNO)VALUES("
                ' Values bind by position: ReqType, Ptno, Ipno, Remarks, session HoCode, then
                ' session UserCode. ReqAmount and BkSlno are written directly into the SQL text.
                Sqlstr = Sqlstr & "" & ReqSlno & ",sysdate," & _Payreq.ReqAmount & ",?,?,?,"
                Sqlstr = Sqlstr & "?,?,?," & _Payreq.BkSlno & ""
                Sqlstr = Sqlstr & ")"
                cn.CommandText = Sqlstr
                cn.Parameters.AddWithValue("?", If(_Payreq.ReqType, ""))
                cn.Parameters.AddWithValue("?", If(_Payreq.Ptno, ""))
                cn.Parameters.AddWithValue("?", If(_Payreq.Ipno, ""))
                cn.Parameters.AddWithValue("?", If(_Payreq.Remarks, ""))
                cn.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
                cn.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                cn.ExecuteNonQuery()
                cn.Parameters.Clear()
                'If the Payment Request for an IP patient update in Ipadmiss 
                If _Payreq.Ipno.Trim <> "" Then
                    Sqlstr = "update ipadmiss set prc_key=? where ip_no=?"
                    cn.CommandText = Sqlstr
                    cn.Parameters.AddWithValue("?", If(ReqSlno, ""))
                    cn.Parameters.AddWithValue("?", _Payreq.Ipno)
                    cn.ExecuteNonQuery()
                    cn.Parameters.Clear()
                End If
            Else
                Sqlstr = "UPDATE PAYMENTREQUEST SET PRD_EDDATE=sysdate, "
                Sqlstr = Sqlstr & " PRN_REQAMOUNT=" & _Payreq.ReqAmount & ",PRC_REQTYPE=?,PRC_REMARKS=?"
                ' The update also requires PT_NO to match, so a key paired with a different
                ' patient changes no row while still committing and returning the key.
                Sqlstr = Sqlstr & " WHERE PRC_KEY=? AND PT_NO=?"
                cn.CommandText = Sqlstr
                cn.Parameters.AddWithValue("?", If(_Payreq.ReqType, ""))
                cn.Parameters.AddWithValue("?", If(_Payreq.Remarks, ""))
                cn.Parameters.AddWithValue("?", ReqSlno)
                cn.Parameters.AddWithValue("?", If(_Payreq.Ptno, ""))
                cn.ExecuteNonQuery()
                cn.Parameters.Clear()
                'If the Payment Request for an IP patient update in Ipadmiss 
                If _Payreq.Ipno.Trim <> "" Then
                    Sqlstr = "update ipadmiss set prc_key=? where ip_no=?"
                    cn.CommandText = Sqlstr
                    cn.Parameters.AddWithValue("?", ReqSlno)
                    cn.Parameters.AddWithValue("?", _Payreq.Ipno)
                    cn.ExecuteNonQuery()
                    cn.Parameters.Clear()
                End If
            End If
            ' The commit covers the request row and the ipadmiss link together. Any exception
            ' before it rolls both back.
            objOledbTrans.Commit()
            oCn.Close()
            Return ReqSlno
        Catch ex As Exception
            If objOledbTrans IsNot Nothing Then objOledbTrans.Rollback()
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cn.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists non-cancelled payment requests for the session's hospital (HoCode), with patient,
    ''' user, gender and age details. Optional filters are patient number, request date range, key
    ''' and BK_SLNO. Placeholders are bound in the order HoCode, patient number, key.
    ''' </summary>
    Public Function LoadPaymentRequest(ByVal ReqSlno As String, ByVal _sptno As String, ByVal dFromdate As Date, ByVal dTodate As Date, Optional ByVal nBkSlno As Long = 0) As DataTable
        Dim dtTemp As DataTable, Sqlstr As String = "", objSettings As New AppSettings
        Dim cn As New OleDbCommand, oCn As New OleDbConnection

        dtTemp = New DataTable
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cn.Connection = oCn
            Sqlstr = "Select PRC_KEY,PRD_DATE,PRN_REQAMOUNT,PRC_REQTYPE,PAYMENTREQUEST.PT_NO,PAYMENTREQUEST.IP_NO,PRC_REMARKS,"
            Sqlstr = Sqlstr & " PRC_CANCEL,PRC_CANCELUSCODE,PRC_CANCELDATE,OPC_KEY,nvl(PRN_PAIDAMOUNT,0) PRN_PAIDAMOUNT ,"
            Sqlstr = Sqlstr & " initcap(replace(salutation.sac_alias,'.','')|| '. ' ||patient.PTC_PTNAME) PTC_PTNAME ,PTC_LOADD1,"
            Sqlstr = Sqlstr & " PTC_LOADD2,PTC_LOADD3,PTC_LOADD4,ptc_EMAIL,nvl(PRC_MAILSEND,'N') PRC_MAILSEND,users.USC_NAME Username,"
            ' Maps the sex codes M, F and T to words; any other code, including null, becomes
            ' "Other".
            Sqlstr = Sqlstr & " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender,"
            ' Builds the age from its non-zero parts only. For example, 34 years, 0 months and 5
            ' days gives "34Y 5D ", and all zeros give an empty string.
            Sqlstr = Sqlstr & " decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge "
            Sqlstr = Sqlstr & " from PAYMENTREQUEST,patient,salutation,users "
            Sqlstr = Sqlstr & " where PAYMENTREQUEST.pt_no=patient.pt_no and patient.sa_code=salutation.sa_code(+) and PAYMENTREQUEST.us_code=users.us_code(+) and nvl(PAYMENTREQUEST.PRC_CANCEL,'N')='N' "
            Sqlstr = Sqlstr & " and PAYMENTREQUEST.MH_CODE=? "
            cn.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            If _sptno.Trim <> "" Then
                Sqlstr = Sqlstr & " AND PAYMENTREQUEST.PT_NO=?"
                cn.Parameters.AddWithValue("?", _sptno)
            End If
            ' Only dFromdate decides whether the date filter applies. dTodate is then used as
            ' given, up to 23:59:59 of that day.
            If dFromdate <> Nothing Then
                Sqlstr = Sqlstr & " AND PRD_DATE BETWEEN TO_DATE('" + dFromdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                Sqlstr = Sqlstr & " AND TO_DATE('" + dTodate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If ReqSlno.Trim <> "" Then
                Sqlstr = Sqlstr & " and PRC_KEY=?"
                cn.Parameters.AddWithValue("?", ReqSlno)
            End If
            ' A BK_SLNO of 0 or less means no booking filter.
            If nBkSlno > 0 Then
                Sqlstr = Sqlstr & " and PAYMENTREQUEST.BK_SLNO=" & nBkSlno & ""
            End If
            Sqlstr = Sqlstr & " order by PRD_DATE,patient.PTC_PTNAME"
            cn.CommandText = Sqlstr
            Using dr As OleDbDataReader = cn.ExecuteReader()
                dtTemp.Load(dr)
            End Using
            oCn.Close()
            Return dtTemp
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Soft-cancels a payment request by setting PRC_CANCEL to 'Y' with the reason, the session
    ''' user and the time, which makes LoadPaymentRequest exclude it from then on. An empty ReqSlno
    ''' skips the update but still commits and returns the empty string, which is the same value
    ''' returned on failure. A key that matches no row is still returned as given.
    ''' </summary>
    Public Function CancelPaymentRequest(ByVal ReqSlno As String, ByVal sReason As String) As String
        Dim dtTemp As DataTable, Sqlstr As String = "", objSettings As New AppSettings, cn As New OleDbCommand, oCn As New OleDbConnection
        Dim objOledbTrans As OleDbTransaction = Nothing
        dtTemp = New DataTable
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cn.Connection = oCn
            objOledbTrans = oCn.BeginTransaction()
            cn.Transaction = objOledbTrans

            If ReqSlno <> "" Then

                Sqlstr = "UPDATE PAYMENTREQUEST SET PRC_CANCEL='Y',PRC_CANCELREASON=?, "
                Sqlstr = Sqlstr & " PRC_CANCELUSCODE=?,PRC_CANCELDATE=sysdate"
                Sqlstr = Sqlstr & " WHERE PRC_KEY=?"
                cn.CommandText = Sqlstr
                cn.Parameters.AddWithValue("?", If(sReason, ""))
                cn.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                cn.Parameters.AddWithValue("?", ReqSlno)
                cn.ExecuteNonQuery()
                cn.Parameters.Clear()
            End If
            objOledbTrans.Commit()
            oCn.Close()
            Return ReqSlno
        Catch ex As Exception
            If objOledbTrans IsNot Nothing Then objOledbTrans.Rollback()
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cn.Dispose()
            oCn.Dispose()
        End Try
    End Function
#End Region

End Class
