' Reads package, procedure, doctor and bill data and writes package approvals for the billing
' screens. Each method opens its own OleDb connection from AppSettings, binds "?" parameters by
' position, loads the reader into a DataTable and disposes the command and connection in Finally.
' On any exception the error is written through SaveTextToFile and the reader methods return
' Nothing, so callers must tell Nothing (failure) apart from an empty table (no rows).
' SavePackageUpdateEntry is the only writer here: it runs three statements per package inside one
' transaction. The error log and GetPackageDetailsByPatientID both read HttpContext.Current, so
' these methods expect to run inside an ASP.NET request.
#Region "Imports"

Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region ' Imports

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns the scheme code and insurance serial of one bill at one hospital code. A NULL
    ''' BMC_CANCEL counts as 'N', so only bills flagged 'C' are left out.
    ''' </summary>
    Public Function GetSchemeDetailsForDiscPatient(ByVal bmcslno$, ByVal HoCode As String) As System.Data.DataTable

        Dim sSql As String = ""
        Dim odt As New System.Data.DataTable
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            ' NVL turns a missing scheme or insurance serial into a single space, not NULL, so
            ' callers should trim before testing for a value.
            sSql = "select nvl(sc_code,' ')sc_code, nvl(ins_slno,' ')ins_slno from billmast where nvl(bmc_cancel,'N')<>'C' and  bmc_slno=? and MH_CODE=? "
            oCmd.CommandText = sSql
            ' OleDb binds "?" by position, so the bill serial must be added before the hospital
            ' code to match the SQL. Nothing is replaced by an empty string so that a value is
            ' always bound.
            oCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            oCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using
            ' The DataTable keeps its rows after the reader closes, so returning it here is fine
            ' even though Finally disposes the command and connection right after.
            Return odt
        Catch ex As Exception
            ' The log text includes the request URL from HttpContext.Current, so this handler
            ' needs a live web request.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Nothing signals failure; a lookup that finds no bill returns an empty table instead.
            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' This Function returns the Shifted Ward/Room Category For a Patient
    ''' This function was created to upload the data of patient services done after room shift.
    ''' </summary>
    Public Function GetShiftedRoomCategory(ByVal ipno As String, ByVal mhcode As String) As System.Data.DataTable

        Dim sSql As String = ""
        Dim sFilter As String = ""
        Dim odt As New System.Data.DataTable
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            ' Reads the current room category of an admission, keyed by IP number and hospital
            ' code. An unknown admission gives zero rows.
            sSql = "     SELECT nvl(IPC_CURRCCODE,'') IPC_CURRCCODE " & _
                    " FROM IPADMISS " & _
                    "   WHERE IP_NO = ? AND IPC_MHCODE =? "
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", If(ipno, ""))
            oCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using
            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the procedure requests of one bill and patient, with the request time and the name of
    ''' the requesting user.
    ''' </summary>
    Public Function GetLabRequestDetails(ByVal bmcSlno As String, ByVal ptno As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim odt As New System.Data.DataTable

        Dim sSql As String = ""
        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            ' The (+) outer join keeps requests whose user code has no match in USERS, with
            ' usc_name NULL. PRD_date comes back as 12-hour text, so any sorting on it in callers
            ' is by string, not by time.
            sSql = "SELECT Pr_slno,to_char(PRD_date,'dd/mm/yyyy hh:mi:ss AM') PRD_date ,usc_name from patprocdreqmst,users where patprocdreqmst.us_code=users.us_code(+) "
            sSql &= " and patprocdreqmst.bmc_slno=? and patprocdreqmst.PT_NO=?"
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", If(bmcSlno, ""))
            oCmd.Parameters.AddWithValue("?", If(ptno, ""))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using
            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's uncancelled package bills at the hospital held in the session. Each row
    ''' carries patient details, the package description, the net amount and a count of open package
    ''' slots.
    ''' </summary>
    Public Function GetPackageDetailsByPatientID(ByVal pt_no$) As System.Data.DataTable
        Dim odt As New System.Data.DataTable
        Dim sSql As String = ""
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            sSql = "  select    patient.ptc_ptname , billmast.PT_NO, "
            ' The status column counts the PACKAGEBILLINGDETAILS rows of the bill whose PKC_STATUS
            ' is 'P' or NULL. For example, slots with P, U and NULL give 2. COUNT never returns
            ' NULL, so the result is 0 when none are open.
            sSql += "  patient.ptc_sex ,  " _
                    + "  patient.ptn_dayage ,  " _
                    + "  patient.ptn_monthage ,  " _
                    + "  patient.ptn_yearage ,  " _
                    + "  to_char(ptd_dob,'dd/mm/yyyy') ptd_dob , " _
                   + "  patient.sa_code , " _
                    + "  bmc_slno , " _
                    + "  bm_no, " _
                    + "  to_char(bmd_date,'dd/mm/yyyy') bmd_date , " _
                   + "  initcap(packagemaster.pkc_desc) pkc_desc,  " _
                    + "  bmn_netamt,  " _
                    + "  (select NVL(count(*),0)  from packagebillingdetails " _
                    + "  where packagebillingdetails.bmc_slno = billmast.bmc_slno and " _
                    + "  nvl(pkc_status,'P')='P') status,  salutation.SAC_ALIAS " _
                    + "  from    " _
                    + "  billmast , packagemaster,patient,salutation   " _
                    + "  where " _
                    + "    billmast.PT_NO=patient.pt_no and " _
                   + "    billmast.sa_code = salutation.sa_code and "

            ' These are inner joins, so a bill with no matching package, patient or salutation row
            ' is dropped. Any non-NULL BMC_CANCEL excludes a bill here, which is stricter than the
            ' 'C' test in GetSchemeDetailsForDiscPatient.
            sSql = sSql + "  billmast.pk_code  = packagemaster.pk_code and " _
                    + "  billmast.BMC_CANCEL is null and " _
                    + "  billmast.PT_NO =  ?  AND BILLMAST.MH_CODE = ? "

            sSql = sSql + "    order by bmd_date, bm_no "


            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", If(pt_no, ""))
            ' The hospital code is taken from Session("HoCode"), not from an argument. A missing
            ' session value is bound as an empty string.
            oCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes a bill serial number and returns its package slots, joined to the bill detail line,
    ''' procedure description and doctor, ordered by slot count.
    ''' </summary>
    Public Function GetProcedureDetailsByPatientID(ByVal bmcslno$) As System.Data.DataTable
        Dim odt As New System.Data.DataTable
        Dim sSql As String = ""
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            sSql = " select    "
            sSql += "  A.bmc_slno bmc_slno , A.bmc_cnt bmc_cnt    , "
            sSql += "  initcap(B.pdc_desc) pdc_desc ,   to_char( A.PKD_SCHDATE,'dd/mm/yyyy') PKD_SCHDATE,A.Pd_code Pd_code, to_char(A.pkd_approveddt , 'dd/MM/yyyy') pkd_approveddt,  "
            ' EnteredDt is filled only for slots with status 'U': it is the latest TSD_ENTDATE of
            ' test results for the same bill, slot and procedure that are marked entered. Every
            ' other status gives NULL.
            sSql += "  DECODE(nvl(A.PKC_STATUS,'P'),'U',(SELECT max(TSD_ENTDATE) FROM TESTRESULT "
            sSql += "  WHERE TESTRESULT.BMC_SLNO = a.bmc_slno AND TESTRESULT.BMC_CNT = a.bmc_cnt "
            sSql += "  AND TESTRESULT.TSC_PDCODESUB  =A.Pd_code AND TSC_ENTERED ='Y'),'') EnteredDt , nvl(A.PKC_STATUS,'P') PKC_STATUS, "
            ' chk decodes the raw column, so a NULL status gives 'N', while PKC_STATUS itself is
            ' reported as 'P' through NVL.
            sSql += "  DECODE(A.PKC_STATUS,'U','Y','N')  chk ,A.do_code, initcap(C.DOC_NAME) DOC_NAME  "
            sSql += "  from    "
            sSql += "  PACKAGEBILLINGDETAILS A ,billdetl,  prodescription B ,doctor C  "
            sSql += "  where "
            sSql += "  A.bmc_slno =  ? and "
            sSql += "  A.bmc_slno = billdetl.bmc_slno and "
            sSql += "  A.bmc_cnt = billdetl.bmc_cnt and "
            sSql += "  A.pd_code    = billdetl.pd_code and"
            ' Fully refunded lines are skipped. For example, quantity 2 with refund 2 is left out,
            ' while quantity 2 with refund 1 is kept. If either value is NULL the comparison is
            ' not true, so that row is also left out.
            sSql += "  billdetl.PDN_QTY<>billdetl.BDN_REFUND and"
            sSql += "  A.pd_code  =  B.pd_code and "
            ' Inner join to DOCTOR, so a slot whose doctor code has no doctor row does not appear.
            sSql += "  A.do_code  =  C.do_code "
            sSql += "  order by A.bmc_cnt     "


            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", If(bmcslno, ""))

            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, sets the bill-line status, sets the slot status with an approval time, then
    ''' appends an APPLOG row. All items share one transaction, so True means every item was written
    ''' and False means none were. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SavePackageUpdateEntry(ByVal PackageList As List(Of PackageUpdateDto)) As Boolean
        Dim oPharDAL As New PharmacyDAL()
        Dim lRes As Boolean = False
        Dim sSql$ = ""
        Dim oDBTransaction As OleDbTransaction
        Dim dtBilldetl As New List(Of String)
        Dim dt As New System.Data.DataTable
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDbfn As New ClassDbFunctions
        Dim spcode As String = ""
        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            ' OleDb requires every command on a connection with a pending transaction to carry
            ' that transaction, so it is set once on the reused command.
            oDBTransaction = oCnn.BeginTransaction()

            oCmd.Transaction = oDBTransaction
            For Each package As PackageUpdateDto In PackageList
                Dim pack = package
                ' The BILLDETL row is matched by bill, slot count and procedure code. If no row
                ' matches, the statement changes nothing and raises no error.
                sSql = " UPDATE BILLDETL SET PKC_STATUS  = ? "
                sSql = sSql + " WHERE BMC_SLNO  = ? and "
                sSql = sSql + "  bmc_cnt   = ? and "
                sSql = sSql + "  pd_code   = ? "
                oCmd.CommandText = sSql
                ' The one command is reused across statements and loop passes, so parameters are
                ' cleared each time. Without this, old values would stay in front and shift every
                ' positional binding.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(pack.pkcstatusforbilling, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.bmcpk_bmcslno, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.bmccount, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.pdcode, ""))
                oCmd.ExecuteNonQuery()


                ' The approval time is the web server's clock, written into the SQL as invariant
                ' text and read back with the matching hh24 mask. Each item gets the time of its
                ' own pass through the loop. This update matches on bill and slot count only, so
                ' it touches every package row of that slot, whatever its procedure code.
                sSql = " UPDATE PACKAGEBILLINGDETAILS SET PKC_STATUS = ?, PKD_APPROVEDDT = to_date('" + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss') "
                sSql = sSql + " WHERE BMC_SLNO  = ? and BMC_CNT=?  "
                oCmd.CommandText = sSql
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(pack.pkcstatusforpackage, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.bmcpk_bmcslno, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.bmccount, ""))
                oCmd.ExecuteNonQuery()

                ' APD_DATE takes the database SYSDATE, but the document date is CLOSEDDATE parsed
                ' with a 12-hour "dd/mm/yyyy hh:mi:ss AM" mask. Text in any other shape makes
                ' TO_DATE fail, which rolls back the whole batch.
                sSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                sSql = sSql + "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE  "
                sSql = sSql + ", apc_mhcode,Apc_Reason,APC_MODULEFROM,APC_MACHINE ) VALUES ( 'LG' , SYSDATE ,  "
                sSql = sSql + "? ,to_date( ?,'dd/mm/yyyy hh:mi:ss AM'), 'Package Details' , 'Updated Slot PKC_STATUS ' , 'U' , 'Completed' ,  "
                sSql = sSql + "? , ? , ?,'Approved Pending Package' ,'IpPackageView',? )  "
                ' Binding order is bill serial, closed date, patient, user, hospital, then IP. The
                ' module, type, before/after texts and reason are fixed literals in the SQL.
                oCmd.CommandText = sSql
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(pack.bmcpk_bmcslno, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.CLOSEDDATE, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.pt_no, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.CLOSEDUSCODE, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.MhCode, ""))
                oCmd.Parameters.AddWithValue("?", If(pack.IP, ""))
                oCmd.ExecuteNonQuery()
                pack = Nothing
            Next

            ' Commit runs only after every item has run all three statements, so a failure on any
            ' later item also undoes the earlier ones.
            oDBTransaction.Commit()
            oCnn.Close()
            Return True


        Catch ex As Exception
            ' The transaction is still Nothing when the failure happens before BeginTransaction,
            ' for example when Open fails, so there is nothing to roll back then.
            If oDBTransaction IsNot Nothing Then
                If oDBTransaction IsNot Nothing Then oDBTransaction.Rollback()
            End If
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists doctors that are active both in DOCTOR and in their DOCTOR_MULTI hospital link, with
    ''' speciality, department and hospital. A doctor linked to two hospitals gives two rows with
    ''' separate Sl numbers, such as 4 and 5.
    ''' </summary>
    Public Function GetDoctors(Optional ByVal sFilterConditions As String = "") As System.Data.DataTable
        Dim odt As New System.Data.DataTable
        Dim sSql As String = ""
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            sSql = " SELECT row_number() over (order by doctor.doc_name  ) Sl,doctor.do_code, "
            sSql &= "       doctor.doc_name, "
            sSql &= "       doctor.DOC_QUAL, "
            sSql &= "       speciality.SPC_DESC, "
            sSql &= "       department.DPC_DESC ,multihospital.mhc_desc"
            sSql &= "  FROM doctor, "
            sSql &= "       speciality, "
            sSql &= "       department, "
            sSql &= "       doctor_multi, "
            sSql &= "      multihospital "
            sSql &= " WHERE     doctor_multi.do_code = doctor.do_code "
            sSql &= "       AND doctor.sp_code = speciality.sp_code "
            ' The (+) join keeps hospital links whose code has no MULTIHOSPITAL row, with mhc_desc
            ' NULL.
            sSql &= "       AND doctor_multi.mh_code = multihospital.mh_code(+) "
            sSql &= "       AND speciality.dp_code = department.dp_code "
            sSql &= "       AND (doctor_multi.DOC_STATUS = 'Y') "
            sSql &= "       AND (doctor.DOC_STATUS = 'Y') "
            ' The filter is appended as raw SQL after AND, with no parameters bound. It must be a
            ' complete condition that carries its own values and uses the table names in this FROM
            ' list. Blank or whitespace-only text adds nothing.
            If sFilterConditions.Trim.Length > 0 Then
                sSql &= "AND " & sFilterConditions.Trim
            End If
            sSql &= "  Order by doctor.doc_name"

            oCmd.CommandText = sSql

            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active procedures (pdc_status 'Y') of one hospital from the procedure view, with
    ''' category, group and billing counter, ordered by description.
    ''' </summary>
    Public Function GetProcedures(ByVal HoCode As String) As System.Data.DataTable
        Dim odt As New System.Data.DataTable
        Dim sSql As String = ""
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            ' The billing counter is outer-joined, so procedures with no counter still appear,
            ' with bcc_desc NULL. Category and group use inner joins, so a procedure whose group
            ' or category is missing is left out.
            sSql = "SELECT vw_prodescription.pd_code, " & _
                   "       vw_prodescription.pdc_desc, " & _
                   "       vw_prodescription.pdn_rate, " & _
                   "       procategory.pc_code, " & _
                   "       procategory.pcc_desc, " & _
                   "       progroup.pgc_desc, " & _
                   "       billcounter.bcc_desc " & _
                   "  FROM vw_prodescription, " & _
                   "       procategory, " & _
                   "       progroup, " & _
                   "       billcounter " & _
                   " WHERE     progroup.pc_code = procategory.pc_code " & _
                   "       AND vw_prodescription.pg_code = progroup.pg_code " & _
                   "       AND billcounter.ou_code(+) = vw_prodescription.ou_code " & _
                   "       AND vw_prodescription.pdc_status = 'Y' " & _
                   "       AND vw_prodescription.mh_code = ? " & _
                   "Order by vw_prodescription.pdc_desc"

            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", If(HoCode, ""))

            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every bill of a hospital within a date range, cancelled ones included, with codes
    ''' turned into readable labels.
    ''' </summary>
    Public Function GetPatientBill(ByVal frmVal As String, ByVal toVal As String, ByVal mhcode As String) As System.Data.DataTable
        Dim odt As New System.Data.DataTable
        Dim sSql As String = ""
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand

        Dim oDbfn As New ClassDbFunctions

        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            sSql = "SELECT TO_CHAR(BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') BMD_DATE, " & _
                   "       BM_NO, "
            ' Unlisted codes fall to the last DECODE value: 'NOT KNOWN' for payment class and
            ' 'Nil' for IP/OP. A NULL cancel flag also reads as 'Active'.
            sSql &= " DECODE(BMC_CACR,'I','IPCREDIT','C','CASH','M','COMPLIMENTARY','O','OP CREDIT','R','CREDIT','NOT KNOWN') BMC_CACR,"
            sSql &= " DECODE(BMC_IPOP,'I','In Patient','O','Out Patient','Nil') BMC_IPOP,"
            sSql &= "       PT_NO, " & _
                    "       PTC_NAME, " & _
                    "       BMN_NETAMT, "
            sSql &= " DECODE(BMC_CANCEL,'C','Cancelled','Active') BMC_CANCEL "
            sSql &= "  FROM BILLMAST "
            ' frmVal and toVal must be dd/MM/yyyy text. The SQL adds 00:00:00 to the start day and
            ' 23:59:59 to the end day, so passing the same day twice returns that whole day.
            sSql &= " WHERE BILLMAST.MH_CODE = ? " & _
                "       AND BMD_DATE >= TO_DATE (? || ' 00:00:00', 'dd/MM/yyyy hh24:mi:ss') " & _
                "       AND BMD_DATE <= " & _
                "              TO_DATE (? || ' 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            oCmd.CommandText = sSql
            ' Bound in SQL order (hospital, from, to), which differs from the method's argument
            ' order.
            oCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            oCmd.Parameters.AddWithValue("?", If(frmVal, ""))
            oCmd.Parameters.AddWithValue("?", If(toVal, ""))

            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oCnn.Close()
            Return odt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the billing counter code and bill number for an outlet code. Several counters on one
    ''' outlet give several rows, and an unknown outlet gives an empty table.
    ''' </summary>
    Public Function GetBCCode(oucode As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim oCnn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim ssql As String = ""
        Dim dt As New DataTable
        Try
            oCnn.ConnectionString = oAppSett.GetConnectionString
            oCnn.Open()
            oCmd.Connection = oCnn

            ssql = " select bc_code,BLC_BILLNO from billcounter where billcounter.OU_CODE =?  "
            oCmd.CommandText = ssql
            oCmd.Parameters.AddWithValue("?", If(oucode, ""))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(oReader)
            End Using
            Return dt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oCnn.Dispose()
        End Try
    End Function
End Class
