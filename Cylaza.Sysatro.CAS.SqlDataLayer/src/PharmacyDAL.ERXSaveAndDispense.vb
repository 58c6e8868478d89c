' Reads and updates the database rows behind uploaded electronic prescriptions (ERX): their detail
' lines, the linked drug-request records, patient insurance entries and the pharmacy bills raised
' against a prescription reference. Each method opens its own OLE DB connection from
' AppSettings.GetConnectionString, binds inputs as positional "?" parameters and disposes the
' command and connection in Finally, so no connection or transaction is shared between calls.
' Lookups return a DataTable or a scalar string, and writes return True or False. Exceptions are
' not rethrown: they are logged through SaveTextToFile and the caller gets an empty or partly
' loaded table, Nothing or False, which it must treat as failure. The SQL is Oracle dialect (NVL,
' dual, sysdate, rownum and (+) outer joins).
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class PharmacyDAL


#Region "ERX Integration"
    ''' <summary>
    ''' Returns every detail line of one ERX upload, with item code, description, quantity,
    ''' instructions and codes, selected by the upload id; a null id is bound as an empty string
    ''' instead of failing.
    ''' </summary>
    Public Function Getitemuploaddetl(ByVal erxupid As String) As DataTable

        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            ' The connection string comes from application settings on each call, so a settings
            ' change takes effect on the next call without a restart of this class.
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn


            strQuery = " SELECT ACT_ID, "
            strQuery &= "       IT_CODE, "
            strQuery &= "       ITC_DESC, "
            strQuery &= "       ACT_QTY, "
            strQuery &= "       ACT_INSTRUCTIONS, "
            strQuery &= "       erxupid, "
            strQuery &= "       cm_code, "
            strQuery &= "       ACT_CODE "
            strQuery &= "  FROM erxuploaddetl "
            strQuery &= " WHERE erxupid = ? "

            Cmd.CommandText = strQuery
            ' OLE DB ignores the parameter name and binds by position, so this value fills the
            ' single "?" in the WHERE clause.
            Cmd.Parameters.AddWithValue("@erxupid", If(erxupid, ""))

            Using Reader As OleDbDataReader = Cmd.ExecuteReader
                ' Load consumes the whole reader into the table; the Using block closes the reader
                ' before the connection is disposed in Finally.
                dt.Load(Reader)
            End Using

            Return dt

        Catch ex As Exception
            ' The log line records the class name, the method name, the exception message and the
            ' raw URL of the current web request, and the exception itself is passed on for the
            ' logger to write.
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            ' On failure the caller receives whatever rows were loaded before the error, usually
            ' none, rather than an exception.
            Return dt
        Finally
            ' Finally runs after the Return in either branch; disposing the connection also closes
            ' it.
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the medicine entries mapped to one drug code, giving item code, cm_code and
    ''' description; more than one row can come back if several items share the drug code.
    ''' </summary>
    Public Function Getmeddesc(ByVal drgcode As String) As DataTable

        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn


            strQuery = " SELECT it_code, cm_code, itc_desc "
            strQuery &= "  FROM meddesc "
            ' NVL turns a null itc_status into 'N', so only rows explicitly marked 'Y' are
            ' returned and rows with no status are left out.
            strQuery &= " WHERE ITC_DRGCODE = ? AND NVL (itc_status, 'N') = 'Y' "

            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@drgcode", If(drgcode, ""))

            Using Reader As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(Reader)
            End Using

            Return dt

        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return dt
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one PATINSURANCE row from the DTO after fetching a serial number for it from the
    ''' database; returns True once the insert has run without an exception.
    ''' </summary>
    Public Function SaveInsurance(ByVal objins As InsuranceDto) As Boolean
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Reader As OleDbDataReader
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            Dim inslno As String = ""

            ' The current year is an integer, so it is concatenated into the SQL text; the
            ' database function gen_parequest_slno receives it and its result becomes the INS_SLNO
            ' of the new row.
            strQuery = " select gen_parequest_slno(" & DateTime.Now.Year & ") insSlNO from dual"
            Cmd.CommandText = strQuery
            ' ExecuteScalar returns the first column of the first row as Object; assigning it to a
            ' String relies on Visual Basic's implicit conversion.
            inslno = Cmd.ExecuteScalar

            strQuery = " INSERT INTO PATINSURANCE (TP_CODE, "
            strQuery &= "                            TPA_ID, "
            strQuery &= "                            IN_CODE, "
            strQuery &= "                            INC_MEMBERID, "
            strQuery &= "                            PO_CODE, "
            strQuery &= "                            INS_POLICYNO, "
            strQuery &= "                            OR_CODE, "
            strQuery &= "                            POC_TYPE, "
            strQuery &= "                            IND_PFDATE, "
            strQuery &= "                            IND_PTO, "
            strQuery &= "                            VISIT_REASON, "
            strQuery &= "                            OP_COPERBASEDON, "
            strQuery &= "                            US_CODE, "
            strQuery &= "                            INS_SLNO, "
            strQuery &= "                            EDDATE) "
            ' There are fourteen placeholders followed by sysdate; the AddWithValue calls below
            ' must stay in exactly this column order, because the names given to them have no
            ' effect on binding.
            strQuery &= "     VALUES (?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            ' The two date placeholders get their strings converted by TO_DATE with a
            ' day/month/year mask, which matches the dd/MM/yyyy text built from FromDate and
            ' ToDate.
            strQuery &= "             TO_DATE(?,'dd/mm/yyyy'), "
            strQuery &= "              TO_DATE(?,'dd/mm/yyyy'), "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            ' EDDATE takes the database server's clock, not the web server's.
            strQuery &= "             sysdate) "

            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@TPACode", If(objins.TPACode, ""))
            Cmd.Parameters.AddWithValue("@TPAId", If(objins.TPAId, ""))
            Cmd.Parameters.AddWithValue("@InsuranceCode", If(objins.InsuranceCode, ""))
            Cmd.Parameters.AddWithValue("@InsuranceMemberID", If(objins.InsuranceMemberID, ""))
            Cmd.Parameters.AddWithValue("@PolicyCode", If(objins.PolicyCode, ""))
            Cmd.Parameters.AddWithValue("@PolicyNumber", If(objins.PolicyNumber, ""))
            Cmd.Parameters.AddWithValue("@OrganisationCode", If(objins.OrganisationCode, ""))
            Cmd.Parameters.AddWithValue("@PolicyType", If(objins.PolicyType, ""))
            ' InvariantCulture keeps "/" as the separator, so a date on the fifth of March is sent
            ' as "05/03/" plus its year and is read back correctly by the 'dd/mm/yyyy' mask
            ' whatever the thread culture is.
            Cmd.Parameters.AddWithValue("@FromDate", objins.FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Cmd.Parameters.AddWithValue("@ToDate", objins.ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Cmd.Parameters.AddWithValue("@Reason", If(objins.Reason, ""))
            Cmd.Parameters.AddWithValue("@OPCoPerBasedOn", If(objins.OPCoPerBasedOn, ""))
            Cmd.Parameters.AddWithValue("@UserCode", If(objins.UserCode, ""))
            Cmd.Parameters.AddWithValue("@inslno", If(inslno, ""))
            Cmd.ExecuteNonQuery()
            ' The affected-row count is not checked; reaching this line means the statement
            ' executed without error.
            Return True

        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return False
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the patient name, patient number, referring doctor, salutation and pharmacy code onto
    ''' the ERX upload master, then copies the salutation, name and insurance serial onto the
    ''' drug-request master, both in one transaction so that either both updates stay or neither
    ''' does.
    ''' </summary>
    Public Function SaveERX(ByVal ptname As String, ByVal sacode As String, ByVal refdoc As String, ByVal drslno As String, ByVal erxupid As String, Optional ByVal inslno As String = "", Optional ByVal ptno As String = "") As Boolean
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Reader As OleDbDataReader
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim oTrans As OleDbTransaction

        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            ' The transaction must be assigned to the command, because OLE DB rejects a command
            ' that runs on a connection with a pending transaction without being enlisted in it.
            oTrans = Cn.BeginTransaction()
            Cmd.Transaction = oTrans
            strQuery = " UPDATE erxuploadmast "
            strQuery &= "   SET ERC_PTNAME = ?, "
            strQuery &= "       PT_NO = ?, "
            strQuery &= "       ERC_REFDOCODE = ?, "
            strQuery &= "       erc_sacode = ?, "
            ' erc_phcode comes from the "PHCode" session value rather than from an argument, so
            ' this method relies on being called inside a web request that has a session.
            strQuery &= "       erc_phcode  = ?"
            strQuery &= " WHERE ERXUPID = ? "

            Cmd.CommandText = strQuery
            ' Binding order follows the SET list and then the WHERE clause: name, patient number,
            ' doctor, salutation, pharmacy code, upload id.
            Cmd.Parameters.AddWithValue("@ptname", If(ptname, ""))
            Cmd.Parameters.AddWithValue("@ptno", If(ptno, ""))
            Cmd.Parameters.AddWithValue("@refdoc", If(refdoc, ""))
            Cmd.Parameters.AddWithValue("@sacode", If(sacode, ""))
            Cmd.Parameters.AddWithValue("@phcode", If(HttpContext.Current.Session("PHCode"), ""))
            Cmd.Parameters.AddWithValue("@erxupid", If(erxupid, ""))
            Cmd.ExecuteNonQuery()

            strQuery = " UPDATE patdrgreqmst "
            strQuery &= "   SET drc_sacode = ?, drc_ptname = ?, INS_SLNO = ? "
            strQuery &= " WHERE dr_slno = ? "

            Cmd.CommandText = strQuery
            ' The first statement's six parameters must be cleared, otherwise the next positional
            ' binding would reuse them and shift every value.
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@sacode", If(sacode, ""))
            Cmd.Parameters.AddWithValue("@ptname", If(ptname, ""))
            ' inslno defaults to an empty string when the caller omits it; the trimmed value is
            ' written as INS_SLNO.
            Cmd.Parameters.AddWithValue("@inslno", inslno.Trim)
            Cmd.Parameters.AddWithValue("@drslno", If(drslno, ""))
            Cmd.ExecuteNonQuery()

            ' Commit happens only after both updates; an update that matches no rows is not an
            ' error and still commits.
            oTrans.Commit()
            Cn.Close()
            Return True

        Catch ex As Exception
            ' Any exception from either statement rolls back the transaction, so a failed second
            ' update also undoes the first.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return False
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts the detail lines of one drug request that still have quantity left and no rate, and
    ''' returns the count as a string such as "0"; returns Nothing if the query fails.
    ''' </summary>
    Public Function CheckRateUpdationStatus(Optional ByVal drslno As String = "") As String
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim Reader As OleDbDataReader
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim Count As String
        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            strQuery = "SELECT COUNT(*) "
            strQuery &= "FROM patdrgreqdet "
            strQuery &= "WHERE dr_slno = ? "
            ' Remaining quantity is drn_qty minus PTN_ERX_DEDUCTQTY with nulls read as 0; for
            ' example 10 ordered and 4 deducted leaves 6 and counts, while 5 ordered and 5
            ' deducted leaves 0 and does not.
            strQuery &= "AND NVL(drn_qty,0) - NVL(PTN_ERX_DEDUCTQTY,0) >0 "
            ' A null rate counts the same as a zero rate, so a line with remaining quantity and no
            ' rate recorded is included.
            strQuery &= "AND NVL(ITN_RATE,0) = 0 "
            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@drslno", If(drslno, ""))
            If IsDBNull(Cmd.ExecuteScalar) = False Then
                Count = Cmd.ExecuteScalar
            End If
            Return Count
        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per non-cancelled bill raised for the ERX reference, giving the quantity
    ''' sold minus the quantity returned across that bill's detail lines.
    ''' </summary>
    Public Function CheckErxMedicineReturnStatus(Optional ByVal erxrefno As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim Quantity As String
        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            ' Both sums treat missing values as 0; a bill whose lines total 10 sold and 10
            ' returned yields bdnqty 0, while 10 sold and 3 returned yields 7.
            strQuery = "SELECT NVL(SUM(bdn_qty),0) - NVL(SUM(bdn_retqty),0) AS bdnqty,nvl(bmc_slno,'')bmc_slno "
            strQuery &= "FROM pbilldetl "
            strQuery &= "WHERE bmc_slno IN "
            strQuery &= "  (SELECT bmc_slno "
            strQuery &= "  FROM pbillmast "
            strQuery &= "  WHERE erxrefno          = ?  "
            ' A null bmc_cancel is read as 'N', so only bills explicitly marked otherwise are
            ' excluded.
            strQuery &= "  AND NVL(bmc_cancel,'N') = 'N' "
            strQuery &= "  ) "
            strQuery &= " GROUP BY bmc_slno"
            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@erxrefno", If(erxrefno, ""))

            Using Reader As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(Reader)
            End Using

            Return dt

        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return dt
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the non-cancelled bills for an ERX reference, joined to the upload master on both
    ''' reference number and member id, with the bill date, number, patient, net amount and a linked
    ''' drug-request serial.
    ''' </summary>
    Public Function GetERXDispenseDetails(Optional ByVal erxrefno As String = "") As DataTable
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection


        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            ' Oracle formats the bill date as text in a 12-hour clock with an am/pm marker, so the
            ' caller receives a display string, not a date value.
            strQuery = "SELECT To_Char(Pbillmast.Bmd_Date,'dd-Mon-yyyy HH12:MI pm') Bmd_Date, "
            strQuery &= "  pbillmast.bm_no, "
            strQuery &= "  pbillmast.pt_no, "
            strQuery &= "  pbillmast.hoc_ptname, "
            strQuery &= "  pbillmast.erxrefno, "
            strQuery &= "  pbillmast.bmn_netamt, "
            strQuery &= "  pbillmast.bmc_slno, "
            strQuery &= "  ERXUPLOADMAST.MEMBERID, "
            strQuery &= "  ERXUPLOADMAST.ERXUPID, "
            strQuery &= "  (SELECT dr_slno "
            strQuery &= "  FROM patdrgreqmst "
            strQuery &= "  WHERE patdrgreqmst.ERXREFNO = ERXUPLOADMAST.erxrefno "
            strQuery &= "  AND patdrgreqmst.MEMBERID = ERXUPLOADMAST.MEMBERID "
            ' rownum = 1 limits the subquery to a single dr_slno when several drug requests share
            ' the reference and member, which keeps the scalar subquery from raising an error;
            ' which row is picked is not defined by this query.
            strQuery &= "  AND rownum                =1 "
            strQuery &= "  ) drslno"
            strQuery &= "  FROM pbillmast, "
            strQuery &= "    ERXUPLOADMAST "
            ' Because the join uses both erxrefno and MEMBERID, a bill appears once for every
            ' upload master row that matches both, so one bill can produce more than one row.
            strQuery &= "  WHERE pbillmast.erxrefno=ERXUPLOADMAST.erxrefno "
            strQuery &= "  AND pbillmast.MEMBERID  =ERXUPLOADMAST.MEMBERID "
            strQuery &= "  AND bmc_slno           IN "
            strQuery &= "  (SELECT bmc_slno "
            strQuery &= "  FROM pbillmast "
            strQuery &= "  WHERE erxrefno          = ? "
            strQuery &= "  AND NVL(bmc_cancel,'N') = 'N' "
            strQuery &= "  ) "

            ' Rows come back with the highest ERXUPID first.
            strQuery &= "   order by ERXUPID desc "
            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@erxrefno", If(erxrefno, ""))

            Using Reader As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(Reader)
            End Using

            Return dt

        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return dt
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the non-cancelled bills for an ERX reference whose bmc_cacr is 'R' and whose net
    ''' amount minus returned amount equals zero; the count is returned as a string, or Nothing on
    ''' error.
    ''' </summary>
    Public Function CheckerxBilledCount(Optional ByVal erxrefno As String = "") As String
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim Reader As OleDbDataReader
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim Count As String
        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            strQuery = "SELECT COUNT(*) "
            strQuery &= "FROM pbillmast "
            ' No NVL is applied here, so a bill with a null bmn_netamt or bmn_mretamt gives a null
            ' difference and is not counted.
            strQuery &= "WHERE (bmn_netamt - bmn_mretamt) = 0 "
            strQuery &= "AND NVL(bmc_cancel,'N')          = 'N' "
            strQuery &= "AND bmc_cacr                     = 'R' "
            strQuery &= "AND erxrefno                    IS NOT NULL "
            strQuery &= "AND erxrefno                     = ?  "
            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@erxrefno", If(erxrefno, ""))
            If Not IsDBNull(Cmd.ExecuteScalar) Then
                Count = Cmd.ExecuteScalar
            End If
            Return Count
        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the same set of non-cancelled, bmc_cacr 'R' bills for the reference, but selects
    ''' those whose credit amount is zero.
    ''' </summary>
    Public Function CheckerxCreditBilledCount(Optional ByVal erxrefno As String = "") As String
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim Reader As OleDbDataReader
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim Count As String
        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            strQuery = "SELECT COUNT(*) "
            strQuery &= "FROM pbillmast "
            ' Unlike the net-amount test in CheckerxBilledCount, a null credit is read as 0 here,
            ' so bills with no credit recorded are counted.
            strQuery &= "WHERE NVL(bmn_credit,0) = 0 "
            strQuery &= "AND NVL(bmc_cancel,'N') = 'N' "
            strQuery &= "AND bmc_cacr            = 'R' "
            strQuery &= "AND erxrefno           IS NOT NULL "
            strQuery &= "AND erxrefno            = ?  "
            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@erxrefno", If(erxrefno, ""))
            If Not IsDBNull(Cmd.ExecuteScalar) Then
                Count = Cmd.ExecuteScalar
            End If
            Return Count
        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks every upload master row carrying the ERX reference as dispensed ('Y'); returns True
    ''' even when no row matches, since the affected count is not checked.
    ''' </summary>
    Public Function UpdateDispenseStatus(ByVal erxrefno As String) As Boolean
        Dim objCommon As New AppSettings()
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim oTrans As OleDbTransaction
        Dim strquery As String = ""
        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            oTrans = Cn.BeginTransaction()
            Cmd.Transaction = oTrans
            strquery = " Update erxuploadmast Set ERC_DISPENSED = 'Y' Where erxrefno = ? "
            Cmd.CommandText = strquery
            Cmd.Parameters.AddWithValue("@erxrefno", If(erxrefno, ""))
            Cmd.ExecuteNonQuery()
            oTrans.Commit()
            Return True

        Catch ex As Exception
            ' Rollback is reached only from this single update, so a failure leaves ERC_DISPENSED
            ' as it was.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return False
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the dr_slno of an ERX upload from its detail table; when several detail rows exist,
    ''' ExecuteScalar yields only the first row's value.
    ''' </summary>
    Public Function Getdrslno(Optional ByVal erxupid As String = "") As String
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim Reader As OleDbDataReader
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Dim drslno As String
        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            strQuery = "Select dr_slno From erxuploaddetl Where erxupid = ? "
            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@erxupid", If(erxupid, ""))
            ' With no matching row, ExecuteScalar returns Nothing rather than DBNull, so the test
            ' passes and Nothing is assigned and returned, the same value the caller sees on
            ' error.
            If Not IsDBNull(Cmd.ExecuteScalar) Then
                drslno = Cmd.ExecuteScalar
            End If
            Return drslno
        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the salutation code, patient name and serial of one drug request together with the
    ''' matching salutation alias.
    ''' </summary>
    Public Function GetERXDowloadedPatientDetails(Optional ByVal drslno As String = "") As DataTable
        Dim objCommon As New AppSettings()
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            Cn.ConnectionString = objCommon.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            strQuery = "SELECT nvl(drc_sacode,'')drc_sacode,nvl(drc_ptname,'')drc_ptname,dr_slno,salutation.sac_alias " _
            & "From patdrgreqmst,salutation " _
            & "Where dr_slno = ? " _
            & "and patdrgreqmst.drc_sacode=salutation.sa_code(+) "

            Cmd.CommandText = strQuery
            Cmd.Parameters.AddWithValue("@drslno", If(drslno, ""))

            Using Reader As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(Reader)
            End Using

            Return dt

        Catch ex As Exception
            objCommon.SaveTextToFile(("Method : " & (System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodInfo.GetCurrentMethod().Name + (" , Exception: " _
                                    + (ex.Message + (" Exception Path : " + (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Return dt
        Finally
            Cmd.Dispose() : Cn.Dispose()
        End Try
    End Function
#End Region

End Class
