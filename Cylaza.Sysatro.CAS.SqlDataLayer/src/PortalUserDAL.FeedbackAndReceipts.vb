' Reads and writes portal data for doctors, visit feedback, feedback forms, receipts, online
' payments, insurance customers and audit log rows, through one OleDb query per method. Each
' method builds its own connection from AppSettings.GetConnectionString, binds values to
' positional "?" placeholders, and loads the rows into a DataTable or runs a single statement. On
' failure most methods log through AppSettings.SaveTextToFile and return Nothing or False;
' GetInsuranceList rethrows instead. GetFeedBackDlt exposes a visit's VSC_SLNO as ConsultationID,
' and UpdateFeedBackStatus takes that value to mark feedback as submitted from the app.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Lists active doctors at a hospital who are not excluded from appointments, numbered by name
    ''' so that one page can be cut out. Leaving both ListCount and PageNumber at -1 returns every
    ''' row; otherwise the outer WHERE keeps rows ((PageNumber-1)*ListCount)+1 to
    ''' PageNumber*ListCount. For example, ListCount 10 and PageNumber 3 gives rows 21 to 30.
    ''' Returns Nothing after logging if the query fails.
    ''' </summary>
    Public Function GetDoctorDetail(ByVal HoCode As String, Optional ByVal ListCount As Integer = -1, Optional ByVal PageNumber As Integer = -1) As DataTable
        Dim dtDoctor As New DataTable
        Dim strQuery As String = ""
        Dim cnTrans As OleDbTransaction
        Dim appLog As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = appLog.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Once BeginTransaction has run, OleDb requires every command on this connection to
            ' carry that transaction, so the assignment on the next line is needed before
            ' executing. The query only reads, and the transaction is not committed here.
            cnTrans = con.BeginTransaction
            cmd.Transaction = cnTrans

            strQuery = "Select * from (SELECT row_number() over( order by a.DOC_NAME) RowNumber,"
            ' COMBINED_IMAGEPATH joins the hospital web image path, a slash and the doctor image
            ' path, so "img" and "d1.jpg" become "img/d1.jpg".
            strQuery = strQuery + " A.doc_name,a.do_code,A.doc_qual Qualification ,A.DOC_MOBILE,E.DPC_DESC,A.DOC_STATUS,CONCAT(CONCAT(H.HOC_WEB_IMAGEPATH, '/'), A.DOC_IMAGEPATH) AS COMBINED_IMAGEPATH   "
            strQuery = strQuery + "  from doctor A,doctor_multi B,  speciality D,   department E  ,hospital H"
            strQuery = strQuery + "  where B.mh_code=?   and A.DOC_STATUS='Y' and B.DOC_STATUS='Y'         "
            ' OleDb binds by position, not by name, so each AddWithValue must follow the order of
            ' the "?" marks in the final text. A Nothing code is bound as an empty string.
            cmd.Parameters.AddWithValue("@HoCode", If(HoCode, ""))
            strQuery = strQuery + "  AND A.sp_code = D.sp_code     "
            strQuery = strQuery + "  AND D.dp_code = E.dp_code       "
            strQuery = strQuery + "  and a.do_code=b.do_code      "
            ' nvl makes a null DOC_NOTINAPPOIMENT count as 'N', so doctors with no value set are
            ' still listed.
            strQuery = strQuery + " AND nvl(a.DOC_NOTINAPPOIMENT,'N') = 'N'"
            strQuery = strQuery + ")"
            If ListCount = -1 And PageNumber = -1 Then
                strQuery = strQuery & " "
            Else
                ' The page bounds are numbers joined into the SQL text, while the hospital code
                ' stays a bound parameter.
                strQuery = strQuery & "  where  RowNumber between " & ((PageNumber - 1) * ListCount) + 1 & "   and " & (PageNumber * ListCount)
            End If
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtDoctor.Load(dr)
            End Using
            con.Close()
            Return dtDoctor
        Catch ex As Exception
            ' cnTrans is only set once the connection has opened, so the check skips Rollback when
            ' Open itself failed.
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            ' The log line reads HttpContext.Current.Request.RawUrl, so it relies on being called
            ' during a web request.
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the session codes and descriptions set up for one doctor at one hospital, keeping
    ''' only sessions whose CSC_STATUS is 'Y'.
    ''' </summary>
    Public Function GetDoctorCession(ByVal HoCode As String, ByVal Do_code As String) As DataTable
        Dim dtDoctor As New DataTable
        Dim strQuery As String = ""
        Dim cnTrans As OleDbTransaction
        Dim appLog As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = appLog.GetConnectionString
            con.Open()
            cmd.Connection = con
            cnTrans = con.BeginTransaction
            cmd.Transaction = cnTrans

            strQuery = "select d.CS_CODE,c.CSC_DESC  "
            strQuery = strQuery + "from docsession d,csession c,doctor_multi B"
            strQuery = strQuery + " where"
            strQuery = strQuery + "  c.CSC_STATUS = 'Y'"
            strQuery = strQuery + " AND c.CS_CODE = d.CS_CODE AND  d.DO_CODE = b.do_code AND d.SSC_MHCODE = b.mh_code"
            strQuery = strQuery & " AND b.do_code =? AND b.mh_code =?"
            ' Do_code is added before HoCode because the placeholders appear as b.do_code =? and
            ' then b.mh_code =?.
            cmd.Parameters.AddWithValue("@Do_code", If(Do_code, ""))
            cmd.Parameters.AddWithValue("@HoCode", If(HoCode, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtDoctor.Load(dr)
            End Using
            con.Close()
            Return dtDoctor
        Catch ex As Exception
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the patient's most recent visit with status 'O' at the given hospital with an active
    ''' doctor, and returns at most one row. The row carries the doctor and department details and
    ''' whether feedback was already sent from the app.
    ''' </summary>
    Public Function GetFeedBackDlt(ByVal Pt_No As String, ByVal HoCode As String) As DataTable
        Dim dtFeedBack As New DataTable
        Dim strQuery As String = ""
        Dim cnTrans As OleDbTransaction
        Dim appLog As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = appLog.GetConnectionString
            con.Open()
            cmd.Connection = con
            cnTrans = con.BeginTransaction
            cmd.Transaction = cnTrans

            strQuery = "SELECT * FROM ( "
            strQuery = strQuery + "SELECT"
            strQuery = strQuery + " V.PT_NO,p.PTC_PTName,V.VSD_DATE As Lastvisited,"
            strQuery = strQuery + " V.VSC_SLNO As ConsultationID,A.doc_name,"
            strQuery = strQuery + " A.do_code,A.doc_qual AS Qualification,"
            strQuery = strQuery + " A.DOC_MOBILE,E.DPC_DESC, A.DOC_STATUS,"
            ' A null VSC_FBSUBMITFROMAPP comes back as 'N', so callers can compare against 'Y'
            ' without checking for null.
            strQuery = strQuery + " V.VSC_STATUS,E.DP_CODE,nvl(V.VSC_FBSUBMITFROMAPP,'N') As VSC_FBSUBMITFROMAPP"
            strQuery = strQuery + " FROM"
            strQuery = strQuery + "  doctor A"
            strQuery = strQuery + "  JOIN doctor_multi B ON a.do_code = b.do_code"
            strQuery = strQuery + "  JOIN speciality D ON A.sp_code = D.sp_code"
            strQuery = strQuery + "  JOIN department E ON D.dp_code = E.dp_code"
            strQuery = strQuery + "  JOIN visitdetl V ON v.do_code = a.do_code AND v.mh_code = b.mh_code"
            strQuery = strQuery + "  JOIN patient p ON p.PT_NO = V.PT_NO"
            strQuery = strQuery + "  WHERE "
            strQuery = strQuery + "  B.mh_code =?"
            cmd.Parameters.AddWithValue("@HoCode", If(HoCode, ""))
            strQuery = strQuery + "  AND A.DOC_STATUS = 'Y'"
            strQuery = strQuery + "  AND v.PT_NO = ?"
            cmd.Parameters.AddWithValue("@Pt_No", If(Pt_No, ""))
            strQuery = strQuery + "  AND V.VSC_STATUS = 'O'"
            ' The ORDER BY sits inside the subquery because ROWNUM is assigned before ordering at
            ' the same query level. Only the outer ROWNUM = 1 therefore picks the latest visit by
            ' vsd_date.
            strQuery = strQuery + " ORDER BY    v.vsd_date DESC"
            strQuery = strQuery + ")"
            strQuery = strQuery + " WHERE ROWNUM = 1"
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtFeedBack.Load(dr)
            End Using
            con.Close()
            Return dtFeedBack
        Catch ex As Exception
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets VSC_FBSUBMITFROMAPP to 'Y' on the visit whose vsc_slno equals consultationId, which is
    ''' the ConsultationID column returned by GetFeedBackDlt. Returns True once the update commits,
    ''' whatever number of rows matched, and returns False after rollback and logging on an
    ''' exception.
    ''' </summary>
    Public Function UpdateFeedBackStatus(ByVal consultationId As String) As Boolean

        Dim strQuery As String = ""
        Dim cnTrans As OleDbTransaction
        Dim appLog As New AppSettings
        Dim dtFeedBack As New DataTable
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = appLog.GetConnectionString
            con.Open()
            cmd.Connection = con
            cnTrans = con.BeginTransaction
            cmd.Transaction = cnTrans

            strQuery = "update  visitdetl set VSC_FBSUBMITFROMAPP = 'Y'"
            strQuery = strQuery & "  where vsc_slno =?"
            cmd.Parameters.AddWithValue("@consultationId", If(consultationId, ""))
            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()
            ' Commit must come before the connection closes; disposing with the transaction still
            ' open would leave the update uncommitted.
            cnTrans.Commit()
            con.Close()
            con.Close()
            Return True
        Catch ex As Exception
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads every question row of the active feedback form whose fbc_formname matches, with its
    ''' group, subgroup and option text. Each of the five joined tables must have its own status
    ''' flag set to 'Y' for a row to appear.
    ''' </summary>
    Public Function GetGeneralFeedBack(ByVal feedBackName As String) As DataTable
        Dim dtFeedBack As New DataTable
        Dim strQuery As String = ""
        Dim cnTrans As OleDbTransaction
        Dim appLog As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = appLog.GetConnectionString
            con.Open()
            cmd.Connection = con
            cnTrans = con.BeginTransaction
            cmd.Transaction = cnTrans

            strQuery = "SELECT b.gr_code,d.grc_desc,b.sg_code, "
            strQuery = strQuery + "e.sgc_desc,b.pfop_slno,c.pfc_option,a.fb_slno"
            strQuery = strQuery + " FROM"
            strQuery = strQuery + " feedbackmaster a,feedbackdetl b,pfoptions c,fbgroup d,fbsubgroup e"
            strQuery = strQuery + " WHERE"
            strQuery = strQuery + " a.fb_slno = b.fb_slno"
            strQuery = strQuery + " AND   b.pfop_slno = c.pfop_slno"
            ' The subgroup joins on both sg_code and gr_code, so a subgroup code only matches
            ' inside its own group.
            strQuery = strQuery + "  AND   b.gr_code = d.gr_code AND   b.sg_code = e.sg_code"
            strQuery = strQuery + "  AND   b.gr_code = e.gr_code AND   b.fbc_status = 'Y'"
            strQuery = strQuery + "  AND   a.fbc_status = 'Y' AND   c.pfc_status = 'Y'"
            strQuery = strQuery + "  AND   d.grc_status = 'Y'  AND   e.sgc_status = 'Y'"
            strQuery = strQuery + "  AND   a.fbc_formname = ?"
            cmd.Parameters.AddWithValue("@feedBackName", If(feedBackName, ""))
            ' Ordering by group, then subgroup, then option serial keeps the rows for each group
            ' and subgroup next to each other, so a caller can build the form by walking the rows
            ' in order.
            strQuery = strQuery & "  ORDER BY"
            strQuery = strQuery + "  gr_code,"
            strQuery = strQuery + "  sg_code, "
            strQuery = strQuery + "  pfop_slno"
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtFeedBack.Load(dr)
            End Using
            con.Close()
            Return dtFeedBack
        Catch ex As Exception
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the receipt number, patient payable amount and transaction type for a patient's
    ''' advance booking with one doctor on one date. A booking with no matching online payment or
    ''' receipt row gives no result row.
    ''' </summary>
    Public Function GetReceiptDtl(ByVal patientId As String, ByVal appointmentDate As String, ByVal doCode As String) As DataTable
        Dim strQuery As String = ""
        Dim cnTrans As OleDbTransaction
        Dim appLog As New AppSettings
        Dim dtReceipts As New DataTable
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = appLog.GetConnectionString
            con.Open()
            cmd.Connection = con
            cnTrans = con.BeginTransaction
            cmd.Transaction = cnTrans

            strQuery = "Select r.RPN_PTPAYABLE, r.RP_NO,o.OPC_TRANSTYPE "
            strQuery = strQuery & "FROM advbookblck a"
            ' bk_slno is turned into text with TO_CHAR so that it can be compared with the text
            ' column opc_transactionid.
            strQuery = strQuery & " JOIN onlinepayments o ON TO_CHAR(a.bk_slno) = o.opc_transactionid"
            strQuery = strQuery & " JOIN RECEIPTMAST r ON r.RPC_SLNO = a.RPC_SLNO"
            strQuery = strQuery & " where a.pt_no=?"
            cmd.Parameters.AddWithValue("@patientId", If(patientId, ""))
            strQuery = strQuery & " and a.DO_CODE=?"
            cmd.Parameters.AddWithValue("@doCode", If(doCode, ""))
            ' appointmentDate must be text in dd/mm/yyyy form, because to_date parses it with that
            ' mask. The parameters are added in the order patient, doctor, date to match the three
            ' placeholders.
            strQuery = strQuery & " and a.PTD_DATE = to_date(?,'dd/mm/yyyy')"
            cmd.Parameters.AddWithValue("@appointmentDate", If(appointmentDate, ""))

            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtReceipts.Load(dr)
            End Using
            con.Close()
            Return dtReceipts
        Catch ex As Exception
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one APPLOG audit row built from the DTO and the current session, and returns the
    ''' same DTO on success. If anything fails, it rolls back, logs the message and source, and the
    ''' function yields Nothing.
    ''' </summary>
    Public Function InsertDigitalBillApplog(ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto) As ApplogDto

        Dim appSetting As New AppSettings
        Dim CMD As New OleDbCommand
        Dim CMDSTR As String
        Dim cnTrans As OleDbTransaction
        Dim con As New OleDbConnection
        Dim cusrId As String
        Try
            con.ConnectionString = appSetting.GetConnectionString
            con.Open()
            CMD.Connection = con
            cnTrans = con.BeginTransaction
            ' cusrId is loaded here but is not used by the insert.
            cusrId = appSetting.GetClinicalUser
            CMD.Transaction = cnTrans

            With _ApplogDTO

                CMDSTR = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON ,  "
                ' APD_DATE and APD_DOCDATE both take the database SYSDATE rather than a value from
                ' the DTO, and APC_TYPE is always the fixed text given in the statement.
                CMDSTR = CMDSTR & "CREATED_US_CODE , APC_MHCODE , apc_machine , apc_osuser , apc_modulefrom ) VALUES ( ? , SYSDATE , ? , SYSDATE , "
                CMDSTR = CMDSTR & " 'Changed Mobile or Email' , ? ,? , ? , ? ,  "
                ' There are thirteen placeholders in this statement, and the thirteen parameters
                ' below are added in the same column order.
                CMDSTR = CMDSTR & " ? , ? ,  ? ,  ?, ? , ? , ? )  "
                CMD.Parameters.AddWithValue("@APC_MODULE", If(.APC_MODULE, ""))
                CMD.Parameters.AddWithValue("@APC_DOCNO", If(.APC_DOCNO, ""))
                CMD.Parameters.AddWithValue("@APC_BEFORE", If(.APC_BEFORE, ""))
                CMD.Parameters.AddWithValue("@APC_ACTION", If(.APC_ACTION, ""))
                CMD.Parameters.AddWithValue("@APC_AFTER", If(.APC_AFTER, ""))
                CMD.Parameters.AddWithValue("@PT_NO", If(.PT_NO, ""))
                ' US_CODE, CREATED_US_CODE and apc_osuser all come from Session("UserCode"), and
                ' APC_MHCODE comes from Session("HoCode"). A missing session value is bound as an
                ' empty string.
                CMD.Parameters.AddWithValue("@US_CODE", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                CMD.Parameters.AddWithValue("@APC_REASON", If(.APC_REASON, ""))
                CMD.Parameters.AddWithValue("@CREATED_US_CODE", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                CMD.Parameters.AddWithValue("@APC_MHCODE", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
                CMD.Parameters.AddWithValue("@apc_machine", If(.APC_MACHINE, ""))
                CMD.Parameters.AddWithValue("@apc_osuser", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                CMD.Parameters.AddWithValue("@apc_modulefrom", If(.APC_MODULEFROM, ""))


                CMD.CommandText = CMDSTR
                CMD.ExecuteNonQuery()
            End With
            cnTrans.Commit()
            con.Close()
            Return _ApplogDTO

        Catch ex As Exception
            If cnTrans IsNot Nothing Then cnTrans.Rollback()
            appSetting.SaveTextToFile("PortalUserDAL ; Method Name : " & Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
        Finally
            CMD.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the online payment row whose OPC_KEY equals PaymentId and runs without a transaction.
    ''' A Nothing PaymentId throws inside the Try block, so it is logged and the method returns
    ''' Nothing.
    ''' </summary>
    Public Function GetPayment(ByVal PaymentId As String) As DataTable
        Dim dtPayment As New DataTable
        Dim CMDSTR As String = ""
        Dim appLog As New AppSettings
        Dim CMD As New Data.OleDb.OleDbCommand
        Dim CN As New OleDb.OleDbConnection
        Try
            CN.ConnectionString = appLog.GetConnectionString
            CN.Open()
            CMD.Connection = CN
            CMDSTR = " Select OPC_KEY, OPD_DATE, OPC_TRANSTYPE, PUN_SLNO, PPN_MEMBERSLNO, PT_NO, IP_NO, OPN_AMOUNT,  "
            CMDSTR = CMDSTR & "PG_SLNO, OPC_PAYMENTSTATUS, OPC_PGMESSAGE, OPC_PGTXNID, OPC_PGRECEIPTNO, OPC_PGGATEWAYNAME,  "
            CMDSTR = CMDSTR & "OPC_PGPAYMENTMODE, MH_CODE, US_CODE, OPC_TRANSACTIONID, OPC_TRANSINFO, OPC_FROM from onlinepayments where opc_key=? "
            ' Single quotes are removed from the id before it is bound, so an id containing quotes
            ' is looked up without them.
            CMD.Parameters.AddWithValue("@PaymentId", PaymentId.Replace("'", ""))
            CMD.CommandText = CMDSTR
            Using dr As OleDbDataReader = CMD.ExecuteReader
                dtPayment.Load(dr)
            End Using
            Return dtPayment
        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CMD.Dispose()
            CN.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists active insurance customers for hospital mhcode, with blacklist and IGST flags
    ''' defaulting to 'N' and line breaks stripped from the GSTIN. Rows can be narrowed by an extra
    ''' condition and paged. Unlike the other readers, a failure is logged and then rethrown wrapped
    ''' in a new Exception.
    ''' </summary>
    Public Function GetInsuranceList(ByVal filter As String, Optional mhcode As String = "", Optional ByVal ListCount As String = "", Optional ByVal PageNumber As String = "") As DataTable
        Dim appLog As New AppSettings
        Dim CN As New Data.OleDb.OleDbConnection
        Dim CMD As New Data.OleDb.OleDbCommand
        Dim dbFunc As New ClassDbFunctions
        Dim dtblInsurance As New DataTable
        Dim CMDSTR As String = ""
        Try
            CN.ConnectionString = appLog.GetConnectionString
            CN.Open()
            CMD.Connection = CN

            CMDSTR = "Select * from ("
            CMDSTR = CMDSTR + " SELECT  distinct row_number() over(ORDER BY CUSTOMER.CUC_NAME) rownumber, CUSTOMER.CU_CODE ,   CUSTOMER.CUC_NAME,nvl(CUSTOMER_MULTI.CUC_BLACKLISTED,'N') CUC_BLACKLISTED,"
            CMDSTR = CMDSTR + " replace(replace(CUSTOMER.CUC_GSTIN,chr(10),''),chr(13),'') CUC_GSTIN,nvl(CUC_APPLYIGST,'N') CUC_APPLYIGST  "
            CMDSTR = CMDSTR + " FROM CUSTOMER,CUSTOMER_MULTI  WHERE  CUSTOMER.CUC_STATUS = 'Y'     "
            CMDSTR = CMDSTR + " AND  CUSTOMER.CU_CODE=CUSTOMER_MULTI.CU_CODE and CUSTOMER_MULTI.CUC_STATUS='Y'    "
            CMDSTR = CMDSTR + " AND  CUSTOMER_MULTI.MH_CODE=?   "
            CMD.Parameters.AddWithValue("@mhcode", If(mhcode, ""))

            ' filter is added as raw SQL after "And", so it must be a complete condition. It must
            ' also contain no "?" marks, because no further parameters are bound. A blank or
            ' all-space filter adds nothing.
            If filter.Trim.Length > 0 Then
                CMDSTR = CMDSTR + " And " + filter
            End If

            CMDSTR = CMDSTR + "  ORDER BY CUSTOMER.CUC_NAME    ASC   "
            CMDSTR = CMDSTR & " )"
            ' An empty string or -1 in both paging arguments means no paging. Otherwise the
            ' strings are converted to numbers for the range, so ListCount "20" and PageNumber "2"
            ' keep row numbers 21 to 40.
            If (ListCount = "" OrElse ListCount = -1) And (PageNumber = "" OrElse PageNumber = -1) Then
                CMDSTR = CMDSTR & " "
            Else
                CMDSTR = CMDSTR & "  where  RowNumber between " & ((PageNumber - 1) * ListCount) + 1 & "   and " & (PageNumber * ListCount)
            End If
            CMD.CommandText = CMDSTR
            Using dr As Data.OleDb.OleDbDataReader = CMD.ExecuteReader
                dtblInsurance.Load(dr)
            End Using
            CN.Close()
            Return dtblInsurance
        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            CMD.Dispose()
            CN.Dispose()
        End Try
    End Function


End Class
