' Runs Oracle SQL over OleDb to read bill, lab-test, payment, appointment-block, booking and
' doctor-leave rows, and to insert one user-login row. Every method is self-contained: it takes
' its connection string from AppSettings, opens its own connection, builds a SQL string with
' single quotes doubled in the values it splices in, executes it, and returns a DataTable or a
' scalar. No state is shared between methods, so they can be called in any order. On an exception
' a method writes a line to the AppSettings log file and returns Nothing (False for the insert).
' The Finally block disposes the command and connection on both paths.
Imports System.Data.OleDb
Partial Public Class PortalUserDAL
    ''' <summary>
    ''' Returns the lab lines of one bill for one hospital, optionally narrowed by patient number
    ''' and a name prefix.
    ''' </summary>
    Public Function GetLabBillDetailsChatbot(ByVal billno As String, ByVal PATID As String, ByVal patientname As String, ByVal hospitalCode As String, Optional startDate As String = "", Optional edate As String = "", Optional doctorCode As String = "", Optional consultationId As String = "") As DataTable
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim dt As New DataTable
        Dim objClsFun As New ClassDbFunctions
        Dim sSQL As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection

            ' Joins the bill header to its detail lines and walks each line's product code up
            ' through its group to its category. Only categories of type 'L' are kept, so a bill
            ' with no such lines gives an empty table, not Nothing.
            sSQL = "SELECT billmast.BM_NO, "
            sSQL += "TO_CHAR(BILLMAST.BMD_DATE,'yyyy/mm/dd') BMD_DATE,"
            sSQL += "  billmast.BMC_SLNO, "
            sSQL += "  billdetl.PD_CODE, "
            sSQL += "   billmast.PT_NO,"
            sSQL += "   billmast.MH_CODE,"

            sSQL += "  billmast.PTC_NAME,"
            sSQL += "  prodescription.PD_CODE, "
            sSQL += "  prodescription.PDC_DESC, "
            sSQL += "  prodescription.PG_CODE, "
            sSQL += "  progroup.PGC_DESC, "
            sSQL += "  progroup.PC_CODE, "
            sSQL += "  procategory.pc_code, "
            sSQL += "  procategory.PCC_DESC, "
            sSQL += "  billdetl.BMC_CNT"
            sSQL += "  FROM billmast, "
            sSQL += "  billdetl, "
            sSQL += "  prodescription, "
            sSQL += "  procategory, "
            sSQL += "  progroup "
            sSQL += " WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
            sSQL += " AND billdetl.PD_CODE      =prodescription.PD_CODE "
            sSQL += " AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
            sSQL += " AND progroup.PC_CODE      =procategory.PC_CODE "
            sSQL += " AND procategory.PCC_TYPE  ='L' "
            ' The bill number is always filtered. Trim plus quote doubling turns an input such as
            ' " a'b " into the literal 'a''b'. A Nothing billno throws here, inside Try, so the
            ' method logs and returns Nothing.
            sSQL += " AND billmast.BM_NO     ='" & billno.Trim.Replace("'", "''") & "'"
            ' An empty PATID skips the patient filter, so that bill number can match for any
            ' patient.
            If Not PATID = "" Then
                sSQL += " AND billmast.PT_NO     ='" & PATID.Trim.Replace("'", "''") & "'"
            End If
            ' The name filter is a prefix match on the uppercased input: 'ann' becomes LIKE
            ' 'ANN%'.
            If patientname <> "" Then
                sSQL += " AND billmast.PTC_NAME like '" & UCase(Trim(Replace(patientname, "'", "''"))) & "%' "
            End If
            If patientname <> "" Then
                sSQL += " AND billmast.PTC_NAME like '" & UCase(Trim(Replace(patientname, "'", "''"))) & "%' "
            End If
            ' The hospital code is quote-doubled but not trimmed, unlike the bill number and
            ' patient number.
            sSQL += " AND billmast.MH_CODE = '" & Replace(hospitalCode, "'", "''") & "' "
            dbocmd.CommandText = sSQL
            ' DataTable.Load drains the reader, and the Using block closes the reader before the
            ' connection is closed.
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            ' Only the message and source are logged. Callers must treat Nothing as failure, which
            ' is distinct from an empty table.
            dbo.SaveTextToFile(vbNewLine & Me.GetType.Name & " - Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Aggregates without GROUP BY, so exactly one row comes back. With no matching module, NCount
    ''' is 0 and SMSTemplate is DBNull. With three matches, NCount is 3 and SMSTemplate is the
    ''' greatest sp_remarks among them.
    ''' </summary>
    Public Function GetServiceParamMessage(ModuleDesc As String, sModule As String) As DataTable
        Dim sCUser As String = ""
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim dbo As New AppSettings
        Dim sSql As String = ""
        Try
            sCUser = dbo.GetClinicalUser
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection
            sSql = " Select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            sSql += "from serviceparam, modules "
            sSql += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            ' The module description is compared case-insensitively, because the input is
            ' uppercased and the column is wrapped in upper. MOC_OPTION must match exactly. nvl
            ' makes a null sp_execute count as 'N', so those rows are excluded.
            sSql += "and  upper(modules.moc_desc)='" + Replace(ModuleDesc.ToUpper, "'", "''") + "' and nvl(sp_execute,'N') ='Y' and MOC_OPTION='" + Replace(sModule, "'", "''") + "'"
            dbocmd.CommandText = sSql
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            dbo.SaveTextToFile(vbNewLine & Me.GetType.Name & " - Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so callers receive Object holding the DataTable or Nothing.
    ''' </summary>
    Public Function GetLabDetailsForEmail(bmc_slno As String, pt_no As String)
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim dt As New DataTable
        Dim objClsFun As New ClassDbFunctions
        Dim ssql As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection
            ' Lists the test results of one bill serial and patient that are flagged as entered.
            ' Each row gets its group description and the bill's e-mail address from correlated
            ' subqueries, so the same address repeats on every row.
            ssql = " SELECT Pd_Code, Tsc_Pdcodesub,Pdc_Testreptype,Bmc_Cnt,"
            ssql += " (SELECT PROGROUP.PGC_DESC FROM PROGROUP  WHERE PROGROUP.PG_CODE = testresult.PG_CODE  )AS PGC_DESC, "
            ssql += " (select bmc_email from billmast where bmc_slno=testresult.bmc_slno) bmc_email "
            ssql += "  FROM Testresult WHERE BMC_SLNO='" + Replace(bmc_slno, "'", "''") + "' AND PT_NO='" + Replace(pt_no, "'", "''") + "' and TSC_ENTERED    = 'Y' "
            dbocmd.CommandText = ssql
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            dbo.SaveTextToFile(vbNewLine & Me.GetType.Name & " - Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' ExecuteScalar yields the first column of the first HOSPITAL row the database returns. With
    ''' several hospital rows only one address comes back, and with no rows the result is Nothing.
    ''' </summary>
    Public Function GetHospitalMail() As String
        Dim dbo As New AppSettings
        Dim ds As New DataTable
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim sSQL As String = ""
        Dim count As String
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            ' Unlike the other methods, the connection is never closed explicitly here; the
            ' Dispose in Finally releases it.
            dbocmd.Connection = dboconnection
            sSQL = "select TO_CHAR(HOC_EMAIL) As Mail from HOSPITAL"
            dbocmd.CommandText = sSQL
            Dim lRes = dbocmd.ExecuteScalar()
            count = lRes
            Return count

        Catch ex As Exception
            Dim strline As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            dbo.SaveTextToFile(strline, ex)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up receipts by the order key stored in Receiptmast.opc_key and adds doctor, patient,
    ''' department, user, patient-type, counter and visit details. Declared without a return type,
    ''' so the DataTable comes back as Object.
    ''' </summary>
    Public Function GetPaymentDetails(ByVal OrderID As String)
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim dt As New DataTable
        Dim objClsFun As New ClassDbFunctions
        Dim ssql As String = ""
        Dim CustCode As String = ""
        Dim msg As String = ""
        Dim strSendingMail As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection

            ssql += "select rm.opc_key,rd.RP_NO,rd.RPC_SLNO, rm.VSC_SLNO ,rm.PT_NO, rm.PTC_NAME, rm.RPN_PTPAYABLE, rm.RPD_DATE, d.DOC_NAME"
            ' NVL shows the first address line and falls back to the second when the first is
            ' null.
            ssql += ",NVL(pt.PTC_LOADD1,pt.PTC_LOADD2) Address,pt.PTC_MOBILE,dp.DPC_DESC,d.DOC_QUAL,u.USC_NAME"
            ' The age text uses the largest non-zero unit: year 34 gives '34Y/', year 0 with month
            ' 3 gives '3M/', and all zero gives a single space. The sex label is then appended, as
            ' in '3M/Female'. Codes other than M, F, T and O also become 'Other'.
            ssql += " ,( DECODE(nvl(ptn_yearage,0),0,DECODE(nvl(ptn_monthage,0),0,DECODE(nvl(ptn_dayage,0),0,' ',TO_CHAR(ptn_dayage)"
            ssql += " || 'D/'),TO_CHAR(ptn_monthage)"
            ssql += " || 'M/'),TO_CHAR(ptn_yearage)"
            ssql += " || 'Y/'))"
            ssql += " || DECODE(pt.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other')  Age,"
            ssql += "  pattype.ptc_desc"
            ssql += "  ,opcounter.CNC_DESC"
            ssql += "  ,visitmast.vsc_userremarks userremarks"
            ' These are implicit inner joins. A receipt yields no row if its doctor, speciality,
            ' department, user, patient type, counter or visit row is absent, and each receipt
            ' detail line (and each matching visit) produces its own row.
            ssql += "  from Receiptdetl rd, Receiptmast rm ,DOCTOR d "
            ssql += "  ,Patient pt,  speciality sp, department dp, users u,pattype  "
            ssql += "  ,opcounter, visitmast  "
            ssql += " where rm.opc_key='" & Replace(OrderID, "'", "''") & "'"
            ssql += " and rm.pt_no = rd.PT_NO and rm.RPC_SLNO =rd.RPC_SLNO and d.DO_CODE =rd.DO_CODE"

            ssql += " AND pt.PT_NO= rd.pt_no  AND d.sp_code = sp.sp_code  AND sp.dp_code = dp.dp_code"
            ssql += " AND u.US_CODE= pt.US_CODE"

            ssql += " AND   pt.pt_code = pattype.pt_code"
            ssql += "  AND   opcounter.cn_code = rm.cn_code"

            ssql += "  AND   visitmast.rpc_slno = rm.rpc_slno"
            dbocmd.CommandText = ssql
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            dbo.SaveTextToFile(vbNewLine & Me.GetType.Name & " - Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the from/to token ranges blocked for one doctor, hospital and consultation session
    ''' on one day. APC_Canceled must be exactly 'N', so cancelled blocks are excluded.
    ''' </summary>
    Public Function GetBlockedTokens(ByVal DoCode As String, ByVal MHCode As String, ByVal cs_code As String, Optional ByVal APDDate As String = "") As DataTable
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim sSQL As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection
            sSQL = "select APN_FROMTOKEN,APN_TOTOKEN from APPBLOCK where MH_CODE= '" & Replace(MHCode, "'", "''") & "' and DO_CODE='" & Replace(DoCode, "'", "''") & "'"
            ' A given APDDate must be in DD-MM-YYYY form for TO_DATE. A malformed value makes the
            ' query fail, so the method logs and returns Nothing. An empty value uses today's date
            ' from the database clock. TRUNC on APD_DATE ignores the stored time of day.
            If APDDate <> "" Then
                sSQL += " and TRUNC(APD_DATE) = TO_DATE('" & Replace(APDDate, "'", "''") & "', 'DD-MM-YYYY') and cs_code = '" & Replace(cs_code, "'", "''") & "' and APC_Canceled='N'"
            Else
                sSQL += " and TRUNC(APD_DATE) = TRUNC(SYSDATE) and cs_code = '" & Replace(cs_code, "'", "''") & "' and APC_Canceled='N'"
            End If
            dbocmd.CommandText = sSQL
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            dbo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the receipt serial linked to a booking for that hospital and patient, provided the
    ''' booking joins to both a receipt detail row and a receipt master row. Without such a row,
    ''' ExecuteScalar gives Nothing.
    ''' </summary>
    Public Function ISPaidORNot(ByVal BookingId As String, ByVal hospitalcode As String, ByVal PatientID As String) As String
        Dim oTrans As OleDbTransaction = Nothing
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim sSQL As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection
            oTrans = dboconnection.BeginTransaction
            dbocmd.Transaction = oTrans
            ' With an empty BookingId no SQL is built. ExecuteScalar then runs with empty command
            ' text and throws, so the method rolls back, logs and returns Nothing.
            If Not BookingId = "" Then
                ' Because the inner joins match on rpc_slno, any returned row already has a
                ' non-null serial, so the NVL fallback to 'N' does not come into play.
                sSQL = " Select NVL(rd.rpc_slno,'N') from ADVBOOKBLCK A Inner JOIN receiptdetl RD "
                sSQL &= " ON A.rpc_slno = RD.rpc_slno"
                sSQL &= " Inner JOIN receiptmast RM "
                sSQL &= " ON RD.rpc_slno = RM.rpc_slno"
                sSQL &= "  where "
                sSQL &= "  A.BK_SLNO='" & BookingId.Trim.Replace("'", "''") & "'"
                sSQL &= " AND A.LH_CODE ='" & hospitalcode.Trim.Replace("'", "''") & "'"
                sSQL &= " AND A.PT_NO ='" & PatientID.Trim.Replace("'", "''") & "'"
            End If
            dbocmd.CommandText = sSQL
            Dim lRes = dbocmd.ExecuteScalar()
            Return lRes
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            dbo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists a patient's open bookings with one doctor that fall on a later calendar day than
    ''' today, earliest first.
    ''' </summary>
    Public Function CheckAppointment(ByVal Bdate As String, ByVal PatientID As String, ByVal DoCode As String, ByVal MHCode As String) As DataTable
        Dim oTrans As OleDbTransaction = Nothing
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable
        Dim sSQL As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection
            oTrans = dboconnection.BeginTransaction
            dbocmd.Transaction = oTrans
            sSQL = "SELECT ad.do_code,ad.cs_code,ad.don_token,ad.pt_no,ad.ptd_date"
            ' The LEFT JOIN keeps bookings that have no visit. When the patient has several visit
            ' rows on the booking date, the booking row repeats once per visit.
            sSQL += " FROM  advbookblck ad LEFT JOIN visitdetl vd ON vd.pt_no = ad.pt_no AND vd.vsd_date = ad.ptd_date"
            ' A booking counts as open only when both ptc_mark and adc_cancel are null.
            sSQL += " WHERE ad.ptc_mark IS NULL AND ad.adc_cancel IS NULL"
            sSQL &= " AND ad.Do_Code ='" & DoCode.Trim.Replace("'", "''") & "'"
            sSQL &= " AND ad.PT_NO ='" & PatientID.Trim.Replace("'", "''") & "'"
            ' SIGN(...) = 1 keeps only dates strictly after today. A booking tomorrow gives 1 and
            ' stays. One today gives 0 and one yesterday gives -1, and both are dropped.
            sSQL += " AND SIGN(TRUNC(ad.ptd_date) - TRUNC(SYSDATE)) = 1"
            sSQL += " ORDER BY PTD_DATE ASC"
            dbocmd.CommandText = sSQL
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            dbo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records one login row and returns True once it is committed. The client IP is read before
    ''' Try, so an exception there reaches the caller without being logged.
    ''' </summary>
    Public Function AddDoctorLogin(ByVal UserCode As String, ByVal HoCode As String) As Boolean
        Dim oTrans As OleDbTransaction = Nothing
        Dim dbo As New AppSettings
        Dim objdt As New ClassDbFunctions
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim sSQL As String = "", sLogSlno As Long, IPAddress As String
        IPAddress = dbo.GetClientIPAddress
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection
            oTrans = dboconnection.BeginTransaction
            dbocmd.Transaction = oTrans
            ' The serial is taken from SEQ_USERLOGIN first and then used by the insert, both
            ' inside one transaction. If the insert fails, the rollback discards the row, but the
            ' sequence value already drawn is not reused.
            sSQL = "Select SEQ_USERLOGIN.nextval from dual"
            dbocmd.CommandText = sSQL
            sLogSlno = dbocmd.ExecuteScalar
            sSQL = " Insert into USERLOGINDETL (ULN_SLNO, ULD_LOGTIME, ULC_TERMINAL, US_CODE, ULD_LASTPINGTIME, MH_CODE, ULC_WEBSESSIONID, ULC_MODULE) "
            ' Login time and last ping time both come from the database sysdate, and the module is
            ' fixed as 'EA'. The session ID is read from the current HTTP session, so without a
            ' request that has session state this throws inside Try, rolls back and returns False.
            sSQL = sSQL & "values (" & sLogSlno & ",sysdate,'" & Replace(IPAddress, "'", "''") & "','" & Replace(UserCode, "'", "''") & "',sysdate,'" & Replace(HoCode, "'", "''") & "','" & System.Web.HttpContext.Current.Session.SessionID & "','EA') "
            dbocmd.CommandText = sSQL
            dbocmd.ExecuteNonQuery()
            oTrans.Commit()
            dboconnection.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            dbo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return False
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a doctor's leave for one consultation session on one day at one hospital, with
    ''' doctor, department and speciality names in initcap.
    ''' </summary>
    Public Function GetDoctorLeaveLsit(ByVal leavedate As String, ByVal HoCode As String, ByVal Do_code As String, ByVal _cs_code As String) As DataTable
        Dim oTrans As OleDbTransaction = Nothing
        Dim dbo As New AppSettings
        Dim dboconnection As New OleDb.OleDbConnection
        Dim dbocmd As New OleDb.OleDbCommand
        Dim objdt As New DataTable

        Dim sSQL As String = ""
        Try
            dboconnection.ConnectionString = dbo.GetConnectionString
            dboconnection.Open()
            dbocmd.Connection = dboconnection

            oTrans = dboconnection.BeginTransaction
            dbocmd.Transaction = oTrans


            sSQL = "SELECT  TO_CHAR(MIN(a.do_date),'dd/mm/yyyy') leavefrom,TO_CHAR(MAX(a.do_date),'dd/mm/yyyy') leaveto,( initcap(b.doc_name) ) doctor,( initcap(c.dpc_desc) ) department,"
            sSQL &= "( initcap(d.spc_desc) ) speciality, e.CSC_DESC consultsession"
            sSQL &= " FROM   docleave a,doctor b,department c,speciality d, csession e"
            sSQL &= " WHERE a.do_code = b.do_code  AND   a.cs_code = e.cs_code  AND   d.dp_code = c.dp_code AND   b.sp_code = d.sp_code "
            sSQL &= " AND   a.doc_mhcode = '" & Replace(HoCode, "'", "''") & "'"
            ' Both BETWEEN bounds are the same leavedate in dd/mm/yyyy form, so only that one day
            ' matches. MIN and MAX therefore both print it, as leavefrom and leaveto. trunc drops
            ' the time part of do_date before the comparison.
            sSQL &= " AND   trunc(a.do_date) BETWEEN TO_DATE('" & leavedate.Trim.Replace("'", "''") & "','dd/MM/yyyy')"
            sSQL &= " AND TO_DATE('" & leavedate.Trim.Replace("'", "''") & "','dd/MM/yyyy')"
            sSQL &= " AND a.do_code ='" & Replace(Do_code, "'", "''") & "'"
            sSQL &= " AND a.CS_CODE ='" & Replace(_cs_code, "'", "''") & "'"
            ' The grouping also includes doc_remarks and the department code, so leave entries on
            ' that day with differing remarks come back as separate rows.
            sSQL &= " GROUP BY ( a.doc_remarks ),( c.dp_code ),( initcap(b.doc_name) ),( e.CSC_DESC ),( initcap(c.dpc_desc) ),( initcap(d.spc_desc) )"
            sSQL &= " ORDER BY MAX(b.doc_name) ASC"
            dbocmd.CommandText = sSQL
            Using dbodr As OleDbDataReader = dbocmd.ExecuteReader
                objdt.Load(dbodr)
            End Using
            dboconnection.Close()
            Return objdt
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            dbo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            dbocmd.Dispose()
            dboconnection.Dispose()
        End Try
    End Function
End Class
