' Reads and updates pharmacy purchase-order approval data in an Oracle database through OLE DB.
' The query methods build SQL text step by step and bind "?" parameters by position, in the order
' the markers appear. They load the reader into a DataTable, and on any exception they log the
' failure and return Nothing instead of a table. Approved orders leave the pending list built by
' POListforApproval once an approver is stamped on the master row. UpdatePOApprDisp stamps that
' approver directly. UpdatePOMultiLevelApproval first writes one row per approval level and stamps
' the approver only when the last level is reached.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Summarises prescriptions of external medicines per medicine and doctor. Optional dates left
    ''' at Nothing become Date.MinValue. A blank or whitespace filter means all doctors. Returns
    ''' Nothing on failure, and an empty table when nothing matches.
    ''' </summary>
    Public Function GetExternalMedicines(Optional ByVal Fdate As Date = Nothing, Optional ByVal Tdate As Date = Nothing, Optional ByVal filter As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim SqlCon As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim dtResults As New DataTable
        Dim rtdata As DataTable
        Dim sqlstring, ClinicalUSER As String
        sqlstring = ""
        ClinicalUSER = ""
        Try
            ' open the database connection
            SqlCon.ConnectionString = appSettings.GetConnectionString()
            SqlCon.Open()
            SqlCmd.Connection = SqlCon
            ' The clinical user value is prepended to the two prescription-side table names as is,
            ' with no separator added here.
            ClinicalUSER = appSettings.GetClinicalUser()

            ' scount counts the prescription rows in each medicine and doctor group, and VSN_QTY
            ' sums their VSN_NUMBER values.
            sqlstring = "SELECT COUNT(*)scount, "
            sqlstring = sqlstring & "  E.EMN_CODE, "
            sqlstring = sqlstring & "  E.EMC_MED_DESC, "
            sqlstring = sqlstring & "  O.DO_CODE, "
            sqlstring = sqlstring & "  D.DOC_NAME, "
            sqlstring = sqlstring & "  E.EMC_GENERIC_DESC, "
            sqlstring = sqlstring & "  SUM(O.VSN_NUMBER) VSN_QTY, "
            ' The subquery returns the medicine's own description when meddesc holds a row with
            ' exactly that text, and null otherwise, since MAX over no rows is null.
            sqlstring = sqlstring & "  (SELECT MAX(itc_desc) FROM meddesc WHERE meddesc.itc_desc=E.EMC_MED_DESC "
            sqlstring = sqlstring & "  )med_desc "
            sqlstring = sqlstring & "FROM EXTMEDICINE E, "

            sqlstring = sqlstring & ClinicalUSER & "OPMEDICINEPRESC O, "
            sqlstring = sqlstring & ClinicalUSER & "OPPATIENTCONSULT C, "
            sqlstring = sqlstring & "  DOCTOR D "
            ' (+) is Oracle's outer-join marker, placed here on the prescription side of the
            ' medicine join.
            sqlstring = sqlstring & "WHERE O.EMN_CODE(+) = E.EMN_CODE "
            sqlstring = sqlstring & "AND D.DO_CODE       =O.DO_CODE "
            sqlstring = sqlstring & "AND O.opn_key       =C.opn_key "
            ' The doctor code is the only bound parameter in this query; the dates below go
            ' straight into the SQL text.
            If (filter.Trim.Length > 0) Then
                sqlstring = sqlstring & " AND O.DO_CODE=?"
                SqlCmd.Parameters.AddWithValue("?", filter)
            End If
            ' Both dates must be set; if only one is given, no date condition is added at all.
            ' Each date is written as dd/MM/yyyy text and parsed back by to_date with the matching
            ' pattern.
            If Fdate <> Date.MinValue And Tdate <> Date.MinValue Then
                sqlstring = sqlstring & " and C.VSD_date >= to_date('" & (New ClassDbFunctions).GetDateString(Fdate, "dd/MM/yyyy") & "', 'dd/mm/yyyy')   "
                sqlstring = sqlstring & " and C.VSD_date <= to_date('" & (New ClassDbFunctions).GetDateString(Tdate, "dd/MM/yyyy") & "','dd/mm/yyyy')  "
            End If
            sqlstring = sqlstring & "GROUP BY E.EMN_CODE, "
            sqlstring = sqlstring & "  E.EMC_MED_DESC, "
            sqlstring = sqlstring & "  O.DO_CODE, "
            sqlstring = sqlstring & "  D.DOC_NAME, "
            sqlstring = sqlstring & "  E.EMC_GENERIC_DESC "
            sqlstring = sqlstring & "   ORDER BY O.DO_CODE, "
            sqlstring = sqlstring & "  E.EMC_MED_DESC"
            SqlCmd.CommandText = sqlstring
            ' The reader is disposed when the Using block ends, and the connection is closed
            ' before the table is handed back.
            Using dataReader As OleDbDataReader = SqlCmd.ExecuteReader
                dtResults.Load(dataReader)
            End Using
            SqlCon.Close()

            rtdata = dtResults
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so logging relies on running
            ' inside a web request. Returning Nothing lets the caller tell a failure apart from an
            ' empty result.
            appSettings.SaveTextToFile(("Method : " & (MethodBase.GetCurrentMethod.DeclaringType.Name & (" : " & (MethodBase.GetCurrentMethod.Name & (" , Exception: " & (ex.Message & (" Exception Path : " & (HttpContext.Current.Request.RawUrl & (" - " & MethodBase.GetCurrentMethod.DeclaringType.Name))))))))), ex, "", "")
            rtdata = Nothing
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try
        Return rtdata
    End Function
    ''' <summary>
    ''' Lists purchase orders for one hospital code that are not cancelled, not closed, not yet
    ''' approved, still valid today and dated within Fdate to Tdate. stcode and sucode narrow the
    ''' list by store and supplier when not blank. _limit "A" keeps orders above the current user's
    ''' approval ceiling and "U" keeps those within it. Any other value, including the default "B",
    ''' applies no amount check.
    ''' </summary>
    Public Function POListforApproval(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal stcode As String = "", Optional ByVal hocode As String = "", Optional ByVal sucode As String = "", Optional ByVal _limit As String = "B") As DataTable
        Dim appSettings As New AppSettings
        Dim SqlCon As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim dtResults As New DataTable
        Dim rtdata As DataTable
        Dim sqlstring As String
        Dim DBF As New ClassDbFunctions
        sqlstring = ""
        Try
            ' open the database connection
            SqlCon.ConnectionString = appSettings.GetConnectionString()
            SqlCon.Open()
            SqlCmd.Connection = SqlCon

            ' SL numbers the rows from the newest order date, independent of the final ORDER BY on
            ' PO number.
            sqlstring = " SELECT ROW_NUMBER ()  OVER ( ORDER BY PORDMAST.POD_DATE DESC )  SL, "
            sqlstring = sqlstring & "PORDMAST.POC_SLNO,    "
            sqlstring = sqlstring & "PORDMAST.PO_NO,  "
            sqlstring = sqlstring & " TO_CHAR (PORDMAST.POD_DATE, 'dd/MM/yyyy') POD_DATE,   "
            sqlstring = sqlstring & " PORDMAST.SU_CODE,  "
            sqlstring = sqlstring & "INITCAP (SUPPLIER.SUC_NAME) SUC_NAME,  "
            sqlstring = sqlstring & "PORDMAST.POC_TYPE,  "
            ' DECODE takes the first matching pair, so 'P' gives 'Pending Req', and codes not
            ' listed give null.
            sqlstring = sqlstring & " DECODE (NVL(PORDMAST.POC_TYPE,''),'P','Pending Req','S','Stock Order','P','Specific Order','B','Balance','R','Repeat','I','Initial')  TYPEDESC, "
            sqlstring = sqlstring & "INITCAP (PORDMAST.POC_REPNAME) POC_REPNAME,  "
            sqlstring = sqlstring & " PORDMAST.PON_AMOUNT PON_AMOUNT,  "
            sqlstring = sqlstring & "NVL(PORDMAST.POC_CANCEL,'N') POC_CANCEL,  "
            sqlstring = sqlstring & "NVL(PORDMAST.POC_CLOSE,'N') POC_CLOSE,       "
            sqlstring = sqlstring & " INITCAP (USERS.USC_NAME) USC_NAME,  "
            sqlstring = sqlstring & " INITCAP (POC_DELIVERY) POC_DELIVERY,  "
            sqlstring = sqlstring & " TO_CHAR (POD_VALIDUPTO, 'dd/MM/yyyy') POD_VALIDUPTO,  "
            ' EXPIRY gives the days left until POD_VALIDUPTO. For example, a validity three days
            ' ahead gives SIGN 1, which matches neither -1 nor 0, so the result is 3. A validity
            ' ending today gives 0 and an empty value, and a past date gives 'Expired'. Because of
            ' the validity condition in the WHERE clause, only the first two cases reach the
            ' output.
            sqlstring = sqlstring & " DECODE (SIGN (DECODE (NVL (POD_VALIDUPTO, ''), '', 0,  TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE))),  -1, 'Expired',0, '', TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE)) EXPIRY, "
            sqlstring = sqlstring & " PO_APPR_USR,  "
            sqlstring = sqlstring & " INITCAP(PSC_DESC) PSC_DESC,nvl(PON_TOTAPPROVALSREQ ,0) TOTAPPREQ,NVL(PON_TOTAPPROVALSCOMP,0) TOTAPPCOMPLETED,  "
            ' APPSTATUS is always returned empty by this query; REJECTED defaults to 'N' when
            ' unset.
            sqlstring = sqlstring & " '' APPSTATUS, NVL(POC_REJECTED,'N') REJECTED,PORDMAST.ST_CODE "
            sqlstring = sqlstring & "FROM PORDMAST, SUPPLIER, USERS,PSTPARAM  "
            sqlstring = sqlstring & "WHERE SUPPLIER.SU_CODE = PORDMAST.SU_CODE "
            sqlstring = sqlstring & "AND USERS.US_CODE = PORDMAST.US_CODE  "
            sqlstring = sqlstring & "AND PORDMAST.ST_CODE = PSTPARAM.ST_CODE  "
            sqlstring = sqlstring & "AND PORDMAST.SU_CODE IS NOT NULL  "
            sqlstring = sqlstring & "AND NVL(PORDMAST.POC_CANCEL,'N')='N' "
            sqlstring = sqlstring & "AND NVL(PORDMAST.POC_CLOSE,'N')='N' "
            ' OLE DB binds "?" markers by position, so each AddWithValue must follow the order of
            ' its marker in the text. For example, with stcode set, sucode blank and _limit "A",
            ' the values go hocode, stcode, user code, user code, then session HOCODE. A Nothing
            ' hocode is bound as an empty string.
            sqlstring = sqlstring & "AND PORDMAST.POC_MHCODE=? "
            SqlCmd.Parameters.AddWithValue("?", If(hocode, ""))
            If (stcode <> "") Then
                ' The whole stcode string is bound as one value inside the IN list.
                sqlstring = sqlstring & "AND PORDMAST.ST_CODE in (?) "
                SqlCmd.Parameters.AddWithValue("?", stcode)
            End If
            ' The start date runs from 00:00:00 and the end date to 23:59:59, so a range from one
            ' day to the same day covers all of that day.
            sqlstring = sqlstring & "AND PORDMAST.POD_DATE >=to_date('" & DBF.GetDateString(Fdate, "dd/MM/yyyy") & " 00:00:00', ' dd/MM/yyyy hh24:mi:ss')   "
            sqlstring = sqlstring & "AND PORDMAST.POD_DATE <=to_date('" & DBF.GetDateString(Tdate, "dd/MM/yyyy") & " 23:59:59',' dd/MM/yyyy hh24:mi:ss')  "
            ' Orders that already have an approver stamped are left out, which is how a fully
            ' approved order drops off this list.
            sqlstring = sqlstring & "AND  PO_APPR_USR IS NULL "
            sqlstring = sqlstring & " AND  POD_VALIDUPTO >= TO_DATE(TO_CHAR(SYSDATE,'DD/MM/YYYY'),'DD/MM/YYYY') "
            If Len(Trim(sucode)) > 0 Then
                sqlstring = sqlstring & "AND PORDMAST.SU_CODE in (?)"
                SqlCmd.Parameters.AddWithValue("?", sucode)
            End If
            ' The ceiling is the highest PSN_AMOUNTTO among slabs linked to the session user,
            ' either directly by user code or through the user's group. It uses the session
            ' HOCODE, not the hocode argument. With no slab, NVL makes the ceiling 0. Example:
            ' with a ceiling of 50000, an order of 60000 falls under "A" and one of 40000 under
            ' "U".
            If _limit = "A" Then
                sqlstring = sqlstring & " AND      PON_AMOUNT >( SELECT NVL(MAX(PSN_AMOUNTTO),0) MAXLIMIT FROM POAPPROVALSLAB,POAPPROVALUSERS "
                sqlstring = sqlstring & " WHERE POAPPROVALSLAB.PSN_SLNO=POAPPROVALUSERS.PSN_SLNO AND (PSC_USCODE=?"
                SqlCmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("usercode"))
                sqlstring = sqlstring & " OR POAPPROVALUSERS.PSC_GRPKEY= (SELECT  GRP_KEY FROM USERS WHERE US_CODE=?)) AND PSC_MHCODE=?"
                SqlCmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("usercode"))
                SqlCmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HOCODE"))
                sqlstring = sqlstring & ")"
            ElseIf _limit = "U" Then
                sqlstring = sqlstring & " AND      PON_AMOUNT <= ( SELECT NVL(MAX(PSN_AMOUNTTO),0) MAXLIMIT FROM POAPPROVALSLAB,POAPPROVALUSERS "
                sqlstring = sqlstring & " WHERE POAPPROVALSLAB.PSN_SLNO=POAPPROVALUSERS.PSN_SLNO AND (PSC_USCODE=?"
                SqlCmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("usercode"))
                sqlstring = sqlstring & " OR POAPPROVALUSERS.PSC_GRPKEY= (SELECT  GRP_KEY FROM USERS WHERE US_CODE=?)) AND PSC_MHCODE=?"
                SqlCmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("usercode"))
                SqlCmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HOCODE"))
                sqlstring = sqlstring & ")"
            End If
            sqlstring = sqlstring & " ORDER BY  PORDMAST.PO_NO DESC, PORDMAST.POD_DATE DESC "
            SqlCmd.CommandText = sqlstring
            Using dataReader As OleDbDataReader = SqlCmd.ExecuteReader
                dtResults.Load(dataReader)
            End Using
            SqlCon.Close()

            rtdata = dtResults
        Catch ex As Exception
            appSettings.SaveTextToFile(("Method : " & (MethodBase.GetCurrentMethod.DeclaringType.Name & (" : " & (MethodBase.GetCurrentMethod.Name & (" , Exception: " & (ex.Message & (" Exception Path : " & (HttpContext.Current.Request.RawUrl & (" - " & MethodBase.GetCurrentMethod.DeclaringType.Name))))))))), ex, "", "")
            rtdata = Nothing
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try
        Return rtdata
    End Function
    ''' <summary>
    ''' Returns the line items for one purchase order serial, or for every order of the hospital
    ''' code when PoSlno is empty. Detail rows cancelled at line level are skipped. It works through
    ''' connection and command fields of the class rather than locals, so it clears earlier
    ''' parameters before binding its own. Returns Nothing on failure.
    ''' </summary>
    Public Function GetPOINDetl(ByVal PoSlno As String, Optional ByVal hocode As String = "") As DataTable
        Dim dt, rtdata As DataTable
        Dim sqlstring As String = ""
        dt = New DataTable
        Try
            ' open the database connection
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            sqlstring = " SELECT ROW_NUMBER ()  OVER ( ORDER BY ITC_DESC ) SL,PORDMAST.POC_SLNO,PORDMAST.PO_NO,TO_CHAR(PORDMAST.POD_DATE,'dd/MM/yyyy') POD_DATE,INITCAP(PSTPARAM.PSC_DESC) PSC_DESC , "
            ' Purchase and free-quantity units are coded B, N or P and shown as Box, No or Pack;
            ' any other code shows as null.
            sqlstring = sqlstring & " INITCAP(MEDDESC.ITC_DESC) ITC_DESC ,ITC_ALIAS,PORDDETL.IT_CODE ,NVL(PDN_QTY,0) PDN_QTY,NVL(PDN_FREE,0) PDN_FREE,DECODE(PORDDETL.ITC_PURTYPE,'B','Box','N','No','P','Pack') ITC_PURTYPE, DECODE(PORDDETL.ITC_FRETYPE,'B','Box','N','No','P','Pack')   ITC_FRETYPE , "
            ' NVL turns missing quantities, rates, discounts, tax and amounts into 0, so totals
            ' computed from these columns never meet a null.
            sqlstring = sqlstring & " NVL(PORDDETL.PDN_RATE,0) PDN_RATE,NVL(PDN_MRP,0) PDN_MRP,NVL(PDN_DISAMT,0) PDN_DISAMT,NVL(PDN_DISPER,0) PDN_DISPER , NVL(PDN_TAXAMT,0) PDN_TAXAMT,INITCAP(TAX.TXC_DESC) TXC_DESC, NVL(PON_AMOUNT,0) PON_AMOUNT,NVL(PDN_VALUE,0) PDN_VALUE,    "
            sqlstring = sqlstring & " INITCAP(USERS.USC_NAME)  USC_NAME,PORDMAST.POC_REMARK ,INITCAP(SUC_NAME) SUC_NAME,  "
            sqlstring = sqlstring & " DECODE (NVL(PORDMAST.POC_TYPE,''),'P','Pending Req','S','Stock Order','P','Specific Order','B','Balance','R','Repeat','I','Initial')  TYPEDESC"
            sqlstring = sqlstring & " FROM PORDMAST,PORDDETL,MEDDESC,TAX,PSTPARAM,USERS,SUPPLIER "
            sqlstring = sqlstring & " WHERE PORDMAST.POC_SLNO = PORDDETL.POC_SLNO "
            sqlstring = sqlstring & " AND PORDDETL.IT_CODE = MEDDESC.IT_CODE "
            sqlstring = sqlstring & " AND PORDMAST.SU_CODE = SUPPLIER.SU_CODE "
            sqlstring = sqlstring & " AND PORDDETL.TX_CODE=TAX.TX_CODE "
            sqlstring = sqlstring & " AND PORDMAST.ST_CODE=PSTPARAM.ST_CODE "
            sqlstring = sqlstring & " AND PORDMAST.US_CODE=USERS.US_CODE "
            sqlstring = sqlstring & " AND PORDMAST.POC_MHCODE=? "
            ' The hospital code is bound first and PoSlno second, matching the order of their
            ' markers.
            _OleDbCommand.Parameters.AddWithValue("?", If(hocode, ""))
            sqlstring = sqlstring & " And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            If PoSlno <> "" Then
                sqlstring = sqlstring & " AND PORDMAST.POC_SLNO =?  "
                _OleDbCommand.Parameters.AddWithValue("?", PoSlno)
            End If
            sqlstring = sqlstring & " ORDER BY ITC_DESC  "

            _OleDbCommand.CommandText = sqlstring
            Using dataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dataReader)
            End Using

            rtdata = dt
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & (MethodBase.GetCurrentMethod.DeclaringType.Name & (" : " & (MethodBase.GetCurrentMethod.Name & (" , Exception: " & (ex.Message & (" Exception Path : " & (HttpContext.Current.Request.RawUrl & (" - " & MethodBase.GetCurrentMethod.DeclaringType.Name))))))))), ex, "", "")
            rtdata = Nothing
        Finally
            ' The Finally block disposes the class-level command and connection, which also closes
            ' the connection.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return rtdata
    End Function
    ''' <summary>
    ''' Stamps the approver, the database time and a remark onto every order in the list inside one
    ''' transaction. Either all updates persist, or on an error all are rolled back and False is
    ''' returned. An empty list commits nothing and returns True. Nothing values in an item are
    ''' bound as empty strings.
    ''' </summary>
    Public Function UpdatePOApprDisp(ByVal POCSLNO As List(Of POApprove)) As Boolean
        Dim AppSettings As New AppSettings
        Dim SqlCmd As New OleDbCommand
        Dim myTrans As OleDbTransaction
        Dim SqlCon As New OleDbConnection
        Dim sqlstring As String = ""
        Dim rtdata As New DataTable
        Dim temp As String = ""
        ' The connection is opened and the transaction begun before the Try, so a failure here
        ' reaches the caller as an exception rather than a False result.
        SqlCon.ConnectionString = AppSettings.GetConnectionString()
        SqlCon.Open()
        SqlCmd.Connection = SqlCon
        myTrans = SqlCon.BeginTransaction
        SqlCmd.Transaction = myTrans
        Try
            For Each apdsp As POApprove In POCSLNO
                ' The command is reused for each order, so the previous order's parameters are
                ' cleared first.
                SqlCmd.Parameters.Clear()
                sqlstring = "update PORDMAST set "
                sqlstring = sqlstring & " PO_APPR_USR =?, POD_APPRDATE= sysdate,POC_APPREMARK=?"
                SqlCmd.Parameters.AddWithValue("?", If(apdsp.PO_APPR_USR, ""))
                SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_APPREMARK, ""))
                sqlstring = sqlstring & " where POC_SLNO =? "
                SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_SLNO, ""))
                SqlCmd.CommandText = sqlstring
                SqlCmd.ExecuteNonQuery()
            Next

            myTrans.Commit()
            SqlCon.Close()
            UpdatePOApprDisp = True
        Catch ex As Exception
            AppSettings.SaveTextToFile(("Method : " & (MethodBase.GetCurrentMethod.DeclaringType.Name & (" : " & (MethodBase.GetCurrentMethod.Name & (" , Exception: " & (ex.Message & (" Exception Path : " & (HttpContext.Current.Request.RawUrl & (" - " & MethodBase.GetCurrentMethod.DeclaringType.Name))))))))), ex, "", "")
            myTrans.Rollback()
            UpdatePOApprDisp = False
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records a multi-level approval or rejection for each order. Each order gets its own
    ''' transaction, committed before the next order starts, so when a later order fails the earlier
    ''' ones stay saved. An order is fully approved, with its approver stamped on the master row,
    ''' only when its highest recorded level equals its TotApprovalLevel.
    ''' </summary>
    Public Function UpdatePOMultiLevelApproval(ByVal POCSLNO As List(Of POApprove)) As Boolean
        Dim AppSettings As New AppSettings
        Dim SqlCmd As New OleDbCommand
        Dim myTrans As OleDbTransaction = Nothing
        Dim SqlCon As New OleDbConnection
        Dim sqlstring As String = ""
        Dim rtdata As New DataTable
        Dim temp As String = ""
        Dim PreviousCompletedLevel As Integer = 0
        SqlCon.ConnectionString = AppSettings.GetConnectionString()
        SqlCon.Open()
        SqlCmd.Connection = SqlCon
        Try
            For Each apdsp As POApprove In POCSLNO
                myTrans = SqlCon.BeginTransaction
                SqlCmd.Transaction = myTrans
                With apdsp
                    ' Each level after the last completed one, up to the approving level, gets a
                    ' row. Example: AppCompletedLevel 1 and ApprovingLevel 3 insert rows for
                    ' levels 2 and 3. If ApprovingLevel is not above AppCompletedLevel, the loop
                    ' inserts nothing.
                    PreviousCompletedLevel = .AppCompletedLevel + 1
                    For i As Integer = PreviousCompletedLevel To .ApprovingLevel
                        SqlCmd.Parameters.Clear()
                        sqlstring = "INSERT INTO PORDAPPROVALDETL (POC_SLNO,"
                        sqlstring = sqlstring & "  PON_APPLEVEL,"
                        sqlstring = sqlstring & "    POC_USCODE,"
                        sqlstring = sqlstring & "    POC_APPSTATUS,"
                        sqlstring = sqlstring & "    POD_APPDATE,"
                        sqlstring = sqlstring & "    POC_REMARKS) VALUES("
                        sqlstring = sqlstring & "?,"
                        SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_SLNO, ""))
                        ' The level number and status letter go into the SQL text directly; only
                        ' the order serial, user and remark are bound, in that order.
                        sqlstring = sqlstring & "" & i & ","
                        sqlstring = sqlstring & "?,"
                        SqlCmd.Parameters.AddWithValue("?", If(.PO_APPR_USR, ""))
                        ' A rejection writes 'R' on every inserted level row, and an approval
                        ' writes 'A'.
                        sqlstring = sqlstring & "'" & IIf(.Rejected, "R", "A") & "',"
                        sqlstring = sqlstring & "SYSDATE,"
                        sqlstring = sqlstring & "?"
                        SqlCmd.Parameters.AddWithValue("?", If(.POC_APPREMARK, ""))
                        sqlstring = sqlstring & ")"
                        SqlCmd.CommandText = sqlstring
                        SqlCmd.ExecuteNonQuery()
                    Next
                End With
                If apdsp.Rejected = False Then
                    SqlCmd.Parameters.Clear()
                    ' The completed count is set to the approving level, not to the number of rows
                    ' just inserted.
                    sqlstring = "UPDATE PORDMAST SET PON_TOTAPPROVALSCOMP=" & apdsp.ApprovingLevel & " WHERE POC_SLNO =?"
                    SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_SLNO, ""))
                    SqlCmd.CommandText = sqlstring
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()
                    sqlstring = "SELECT NVL(MAX(PON_APPLEVEL),0) FROM PORDAPPROVALDETL WHERE POC_SLNO=?"
                    SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_SLNO, ""))
                    SqlCmd.CommandText = sqlstring
                    ' Reads back the highest level stored for the order, including rows just
                    ' inserted, and turns it into a string by concatenating it with "". Example:
                    ' TotApprovalLevel 3 with stored levels 1 to 3 gives 3. The order is then
                    ' stamped as approved and no longer appears in POListforApproval.
                    Dim lastLvl As Object = SqlCmd.ExecuteScalar & ""
                    If lastLvl = apdsp.TotApprovalLevel Then
                        SqlCmd.Parameters.Clear()
                        sqlstring = "update PORDMAST set "
                        sqlstring = sqlstring & " PO_APPR_USR =?, POD_APPRDATE= sysdate,POC_APPREMARK=?"
                        SqlCmd.Parameters.AddWithValue("?", If(apdsp.PO_APPR_USR, ""))
                        SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_APPREMARK, ""))
                        sqlstring = sqlstring & " where POC_SLNO =? "
                        SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_SLNO, ""))
                        SqlCmd.CommandText = sqlstring
                        SqlCmd.ExecuteNonQuery()
                    End If
                Else
                    SqlCmd.Parameters.Clear()
                    ' A rejected order gets only the rejected flag; its completed-approval count
                    ' and approver stay unchanged.
                    sqlstring = "UPDATE PORDMAST SET POC_REJECTED ='Y' WHERE POC_SLNO =?"
                    SqlCmd.Parameters.AddWithValue("?", If(apdsp.POC_SLNO, ""))
                    SqlCmd.CommandText = sqlstring
                    SqlCmd.ExecuteNonQuery()
                End If
                myTrans.Commit()

            Next
            SqlCon.Close()
            UpdatePOMultiLevelApproval = True
        Catch ex As Exception
            AppSettings.SaveTextToFile(("Method : " & (MethodBase.GetCurrentMethod.DeclaringType.Name & (" : " & (MethodBase.GetCurrentMethod.Name & (" , Exception: " & (ex.Message & (" Exception Path : " & (HttpContext.Current.Request.RawUrl & (" - " & MethodBase.GetCurrentMethod.DeclaringType.Name))))))))), ex, "", "")
            ' Only the transaction of the order that failed is rolled back, since earlier orders
            ' were already committed.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            UpdatePOMultiLevelApproval = False
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try
    End Function
End Class
