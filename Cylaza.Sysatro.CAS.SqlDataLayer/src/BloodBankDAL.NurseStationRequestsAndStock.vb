' Provides the blood bank's data-access methods on the partial BloodBankDAL class. Each method
' opens its own OleDb connection from AppSettings.GetConnectionString, runs SQL with positional
' "?" parameters and disposes the command and connection in Finally. UpdateBleedingAsInactive is
' the only writer: it marks a bleeding inactive and, when screening results are given, overwrites
' the screening row and may rebuild the disease map, all in one transaction. The other methods
' fill a DataTable from a reader, covering bleeding types, nurse-station requests and their
' cross-match state, bills, procedure request lines and component stock. Exceptions are logged
' through AppSettings.SaveTextToFile with the request URL, and the method returns False or Nothing
' instead of rethrowing.
Imports System
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class BloodBankDAL
    ''' <summary>
    ''' Returns True only after Commit. Any exception inside the Try rolls back everything, so the
    ''' status flag, the screening values and the map are saved together or not at all. Open and
    ''' BeginTransaction run before the Try, so an exception from them reaches the caller without
    ''' being logged.
    ''' </summary>
    Public Function UpdateBleedingAsInactive(ByVal BleedCode As String, ByVal MHCODE As String, ByVal infArray As Cylaza.Sysatro.CAS.Core.BloodBankBloodInfectionsDto) As Boolean
        Dim appSettings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim transaction As OleDbTransaction
        Dim strSQLString As String = ""
        Dim preSQLString As String = ""
        conn.ConnectionString = appSettings.GetConnectionString()
        conn.Open()
        command.Connection = conn
        transaction = conn.BeginTransaction()
        command.Transaction = transaction
        Dim _Result As Boolean
        Try
            ' strSQLString starts empty, so this is the whole statement. The affected-row count is
            ' ignored: a code that matches nothing still goes on to the later steps and can still
            ' return True.
            strSQLString = strSQLString & "Update BloodBankBleedingDetails set BBBD_ActiveStatus='N' where BBBD_BLEEDEDCODE=? and MH_CODE=? "
            command.CommandText = strSQLString
            command.Parameters.Clear()
            command.Parameters.AddWithValue("?", BleedCode.Trim)
            command.Parameters.AddWithValue("?", If(MHCODE, ""))
            command.ExecuteNonQuery()
            ' With no screening DTO, only the active flag changes.
            If Not IsNothing(infArray) Then
                strSQLString = " UPDATE BLOODSCREENINGTESTS "
                ' OleDb binds "?" placeholders by position, so the eight AddWithValue calls below
                ' must stay in this column order, from SURGICAL_CAUSE to BST_SC through VDRL to
                ' BST_VDRL. A Nothing property is bound as an empty string.
                strSQLString = strSQLString & " SET BST_SC=? ,BST_ABNORMALHEMO=?" & _
                                             ", BST_ANTIHIV=?, BST_HBSAG=?" & _
                                             ", BST_HCV=?, BST_IRREGUDANTB=?" & _
                                             ", BST_MP=?, BST_VDRL=? "
                strSQLString = strSQLString & " WHERE BST_BLEEDINGCODE=?"
                command.CommandText = strSQLString
                command.Parameters.Clear()
                command.Parameters.AddWithValue("?", If(infArray.SURGICAL_CAUSE, ""))
                command.Parameters.AddWithValue("?", If(infArray.AbnormalHb, ""))
                command.Parameters.AddWithValue("?", If(infArray.AntiHiv, ""))
                command.Parameters.AddWithValue("?", If(infArray.HBSAG, ""))
                command.Parameters.AddWithValue("?", If(infArray.HCV, ""))
                command.Parameters.AddWithValue("?", If(infArray.IRREGUD_ANTIB, ""))
                command.Parameters.AddWithValue("?", If(infArray.MP, ""))
                command.Parameters.AddWithValue("?", If(infArray.VDRL, ""))
                ' The trimmed bleeding code is bound last because it fills the WHERE placeholder.
                command.Parameters.AddWithValue("?", BleedCode.Trim)
                command.ExecuteNonQuery()
                strSQLString = ""
                strSQLString = " SELECT BSC_DISEASEFROMMASTER "
                strSQLString = strSQLString & " from BLOODBANKPARAMETER"
                command.CommandText = strSQLString
                command.Parameters.Clear()
                ' ExecuteScalar returns the first column of the first row. If the parameter table
                ' has no row, this is Nothing, and Trim(Nothing) gives "", which acts like any
                ' flag other than "Y".
                Dim Msatervalue As String = command.ExecuteScalar()
                ' An empty InfectNames list leaves the existing map untouched, even when the flag
                ' is "Y".
                If infArray.InfectNames.Count > 0 Then
                    ' The map is kept only when the flag is "Y": its old rows are cleared and
                    ' the entries are written under the screening row's BST_CODE.
                    If Trim(Msatervalue) = "Y" Then
                        strSQLString = " SELECT BST_CODE "
                        strSQLString = strSQLString & " from BLOODSCREENINGTESTS where BST_BLEEDINGCODE=?"
                        command.CommandText = strSQLString
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("?", BleedCode.Trim)
                        ' BleedCode is reused to hold BST_CODE, so from here on the delete and
                        ' inserts key on the screening code, not the bleeding code. If several
                        ' screening rows share the bleeding code, the first row returned is used.
                        BleedCode = command.ExecuteScalar()
                        ' Deleting before inserting makes this a full replacement. After the loop,
                        ' the map holds exactly the passed entries for that BST_CODE.
                        strSQLString = "Delete BBSCREENDISEASESMAP where BST_CODE = ?"
                        command.CommandText = strSQLString
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("?", If(BleedCode, ""))
                        command.ExecuteNonQuery()
                        ' One INSERT is run per entry, with the parameters cleared each pass.
                        ' Duplicate BIC_CODE values in the list are inserted as many times as they
                        ' appear.
                        For Each izn As Cylaza.Sysatro.CAS.Core.BloodInfectionamesDTO In infArray.InfectNames
                            strSQLString = "INSERT INTO BBSCREENDISEASESMAP(BST_CODE" & " , "
                            strSQLString = strSQLString & "    BIC_CODE  "
                            strSQLString = strSQLString & "   ) "
                            strSQLString = strSQLString & "  VALUES ( "
                            strSQLString = strSQLString & " ?, "
                            strSQLString = strSQLString & " ?) "
                            command.CommandText = strSQLString
                            command.Parameters.Clear()
                            command.Parameters.AddWithValue("?", BleedCode.Trim)
                            command.Parameters.AddWithValue("?", If(izn.BIC_CODE, ""))
                            command.ExecuteNonQuery()
                        Next
                    End If
                End If

            End If
            ' Commit comes before _Result is set, so True is returned only once every statement
            ' has been committed.
            transaction.Commit()
            conn.Close()
            _Result = True
            Return _Result
        Catch ex As Exception
            ' Logs the class, method, message and raw URL, then rolls back so none of the earlier
            ' statements in this call remain.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            transaction.Rollback()
            _Result = False
            Return _Result
        Finally
            ' Finally runs after either Return, so the connection is released on success and on
            ' failure.
            command.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active bleeding types with an Initcap name and the gap in days, optionally filtered by
    ''' a case-insensitive substring. For example, " whole " becomes "WHOLE" and matches any name
    ''' whose upper case contains WHOLE.
    ''' </summary>
    Public Function GetBleedingTypes(ByVal sWord As String, ByVal MHCODE As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim ResultTable As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = "select T.BTC_TYPECODE TypeCode, Initcap(T.BTV_TYPENAME) TypeName, T.BTN_BLEEDGAP BleedingGapDays from BLOODBANKBLEEDINGTYPES T where T.BTV_ACTIVESTATUS='Y'"
            If sWord.Trim.Length > 0 Then
                ' Oracle's || builds the pattern from the bound value. A % or _ typed in sWord
                ' therefore acts as a LIKE wildcard.
                strSql = strSql & " and upper(T.BTV_TYPENAME) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", sWord.Trim.ToUpper)
            End If
            ' The parameter is added only together with the filter clause, which keeps the
            ' placeholder count equal to the parameter count. Rows are sorted by the raw name, not
            ' the Initcap form.
            strSql = strSql & " order by T.BTV_TYPENAME"
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            Return ResultTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per blood request for the patient under the hospital code. Each row has the
    ''' request and required dates, a comma-joined summary of the requested components and the
    ''' requesting user's name. In the to_char masks, hh is the 12-hour clock and no AM/PM marker is
    ''' added.
    ''' </summary>
    Public Function DonorDetailsRequestFrmNS(ByVal pt_no As String, ByVal MHCODE As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim ResultTable As New DataTable
        Try

            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSql = "select B.BR_CODE, to_char(B.BR_REQUESTEDDT,'dd/MM/yyyy hh:mi:ss') BR_REQUESTEDDT, to_char(B.BR_REQUIREDDT,'dd/MM/yyyy hh:mi:ss') BR_REQUIREDDT, "
            ' XMLAGG joins "name-nbsp-pints," for each detail row, and component R001 also gets
            ' its RBC type in brackets. SUBSTR cuts at the last comma. For example, detail rows X
            ' with 2 pints and Y with 1 give "X-nbsp-2,Y-nbsp-1," trimmed to "X-nbsp-2,Y-nbsp-1".
            ' TRIM and this extraction expression appear twice and must stay identical.
            strSql = strSql & " SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(RD.BRD_COMPONENT ,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(RD.BRD_COMPONENT ,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , ',', -1)-1)   "
            strSql = strSql & " RequstedComponents, initcap(U.USC_NAME) USC_NAME  from BloodRequestHDR B, BloodRequestDtl RD, BloodComponent BC, BloodRBCTypes T, users U  "
            ' The (+) outer join on BloodRBCTypes keeps components that have no RBC type. The two
            ' parameters are added in placeholder order: hospital code, then patient id.
            strSql = strSql & "where B.MH_CODE=? and " & _
                         " B.BR_CODE=RD.BRD_BRCODE and U.US_CODE=B.BR_USERCODE and " & _
                         " RD.BRD_COMPONENT=BC.BC_CODE and " & _
                         "T.BRT_TYPECODE(+)=RD.BRD_TYPE and " & _
                         "B.BR_PATIENTID=? "
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", pt_no.Trim)

            ' Grouping on the header columns collapses the detail rows into one row per request.
            ' to_number sorts codes numerically, so request 10 comes before request 9, which text
            ' ordering would not do.
            strSql = strSql & _
                "group by B.BR_REQUESTEDDT, B.BR_REQUIREDDT, B.BR_CODE, B.BR_PATIENTID, B.BR_USERCODE, U.USC_NAME " & _
                "order by to_number(B.BR_CODE) desc"
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            Return ResultTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's registered donors who bled on or after the request date, each paired
    ''' with the cross-match state of the given request.
    ''' </summary>
    Public Function NSstatusInfo(ByVal pt_no As String, ByVal Requestdatestr As DateTime, ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim ResultTable As New DataTable

        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The double-quoted aliases, such as "Bleeded Date", become the DataTable column names
            ' exactly as written, spaces included.
            strSql = "SELECT D.DNC_NAME ""Donor"",  TRUNC (B.BBBD_BLEEDEDDATE) AS ""Bleeded Date"", "

            ' NVL turns a null BR_CROSSMATCH into 'NoData', which DECODE maps to 'Cross Match
            ' Failed'. Any stored value, whatever it is, shows as 'Cross Matched'.
            strSql = strSql & "DECODE (NVL (H.BR_CROSSMATCH, 'NoData'), 'NoData', 'Cross Match Failed',  " & _
                  "'Cross Matched') ""Status"",   H.BR_REMARKS ""Remarks"" "

            strSql = strSql & "  FROM BloodBankBleedingDetails B, DonorList D, BloodRequestHDR H "

            ' The date is written into the SQL text as dd/MM/yyyy with the invariant culture,
            ' matching the TO_DATE mask. Both sides are truncated to whole days, so a request made
            ' late in a day still includes bleedings from earlier that day.
            strSql = strSql & "WHERE B.MH_CODE=? and " & _
                              "TRUNC (B.BBBD_BLEEDEDDATE) >= TO_DATE ('" & Requestdatestr.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                              "'DD/MM/YYYY') "
            strSql = strSql & "AND D.DNC_CODE = B.BBBD_DONORID " & _
                            "AND D.DNC_PATIENTID = ? " & _
                            "AND H.BR_PATIENTID = D.DNC_PATIENTID " & _
                            "AND H.BR_CODE = ?"
            ' Only three values are bound, because the date is literal text. Their order follows
            ' the placeholders: hospital code, patient id, request code.
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", pt_no.Trim)
            cmd.Parameters.AddWithValue("?", RequestCode.Trim)


            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            Return ResultTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the bags cross-matched against one request, with blood group alias and derived
    ''' statuses for cross-match, issue, processing and return.
    ''' </summary>
    Public Function NSstatusInfoList(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim ResultTable As New DataTable

        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = " SELECT C.BCSD_FINALBAGNO BagNo, C.BCSH_BG_CODE, BG.BGC_ALIAS BLOODGROUP,  "
            strSql = strSql & "       DECODE (NVL (A.BR_CROSSMATCH, 'NoData'), "
            strSql = strSql & "               'NoData', 'Not Cross Matched', "
            strSql = strSql & "               'Cross Matched') CMStatus ,"
            ' 'T' maps to Issued and 'F' to Added to Cross Match. Any other value, null included,
            ' maps to Not Issued.
            strSql = strSql & "    DECODE (B.BBCM_ISSUE ,"
            strSql = strSql & "      'T', 'Issued',"
            strSql = strSql & "   'F', 'Added to Cross Match',"
            strSql = strSql & "   'Not Issued')"
            strSql = strSql & "    ISStatus,"

            strSql = strSql & " D.BBBD_DONORID DONORID, DL.DNC_PATIENTID PT_NO, "
            ' These two DECODEs have no default, so values other than Y/N or T/F come back as
            ' null.
            strSql = strSql & " DECODE(A.BR_UNDERPROCESS,'Y','Under Processing','N','Requested')Processstat, "
            strSql = strSql & " DECODE(B.BBCM_RETURN,'T','Returned','F','Not Returned')Returnstat,"

            ' BR_REMARKS is returned twice, once under its own name and once under the quoted
            ' alias "Remarks".
            strSql = strSql & " A.BR_REMARKS ,  A.BR_REMARKS ""Remarks"" "
            strSql = strSql & "  FROM BloodRequestHDR A, "
            strSql = strSql & "       BloodBankCrossMatch B, "
            strSql = strSql & "       BLOODCOMPONENTSTOCKDETAIL C, "
            strSql = strSql & "       BloodBankBleedingDetails D, "
            strSql = strSql & "       BloodComponentstockheader h, "
            strSql = strSql & "       BloodGroup BG ,   DONORLIST DL"

            ' Codes are compared after TRIM on both sides, so values padded with blanks still
            ' join.
            strSql = strSql & " WHERE  A.MH_CODE=? and   TRIM (A.BR_CODE) = TRIM (B.BBCM_REQUESTCODE) "
            strSql = strSql & "       AND TRIM (B.BBCM_BAGNO) = TRIM (C.BCSD_FINALBAGNO) "
            ' The (+) outer joins to the bleeding details and the donor list keep bags that have
            ' no bleeding record. Their DONORID and PT_NO are then null.
            strSql = strSql & "       AND TRIM (H.BCSH_BLEEDCODE) = TRIM (D.BBBD_BLEEDEDCODE(+) ) "
            strSql = strSql & "       AND TRIM (C.BCSD_HEADERCODE) = TRIM (H.BCSH_PROCESSCODE) "
            strSql = strSql & "      AND BG.BG_CODE = C.BCSH_BG_CODE     "
            strSql = strSql & "      AND D.BBBD_DONORID =  DL.DNC_CODE(+)  "
            strSql = strSql & "      AND TRIM(A.BR_CODE)= ?"
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", RequestCode.Trim)
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            Return ResultTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every billmast column for rows with the given bill number whose date falls on the
    ''' same calendar day as BillDate.
    ''' </summary>
    Public Function BillDetails(ByVal BillNo As String, ByVal BillDate As DateTime, ByVal MHCODE As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim ResultTable As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = "select B.* from billmast B where B.BM_NO =?"
            cmd.Parameters.AddWithValue("?", BillNo.Trim())
            ' The date is embedded as dd/MM/yyyy text, so BillNo is the only bound value and the
            ' single placeholder stays in order.
            strSql = strSql & " and TRUNC (B.BMD_DATE) = TO_DATE ('" & BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'DD/MM/YYYY') "
            ' All matching rows fall on one day, so this ordering only puts later times first.
            strSql = strSql & " order by B.BMD_DATE desc "
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            Return ResultTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail lines of one procedure request, joined to its master row, with lookup
    ''' descriptions and fixed columns Saved=1, Removed=0 and Edited=0 on every row.
    ''' </summary>
    Public Function GetAllProcedureDataByRequestNo(ByVal _ReqNO As String, ByVal MHCODE As String) As DataTable
        Dim dtResult As New DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Try

            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' Slno and ItemSlno use the same window, so both hold the same number on each row. The
            ' earliest pickup gets 1, and rows with equal pickup dates are numbered in no fixed
            ' order.
            strSql = "  SELECT  ROW_NUMBER() OVER (ORDER BY USD_PICKUPDATE ASC) AS Slno,ROW_NUMBER() OVER (ORDER BY USD_PICKUPDATE ASC) AS ItemSlno, PATPROCDREQDET.PR_SLNO,    "
            strSql = strSql & "         PD_CODE AS ProcedureCode,    "
            ' These scalar subqueries give null when no lookup row matches. Oracle raises an error
            ' if one matches more than one row.
            strSql = strSql & "         (SELECT PDC_DESC FROM PRODESCRIPTION WHERE patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE)AS Procedure,    "
            strSql = strSql & "             PRN_QTY AS Qty,PP_CODE AS PickTimeCode, "
            strSql = strSql & "            (SELECT PPC_DESC FROM PICKUPTIME WHERE patprocdreqdet.PP_CODE = PICKUPTIME.PP_CODE) AS PickTime, "
            strSql = strSql & "            PPC_CODE AS PickContainerCode, "
            strSql = strSql & "            (SELECT PPC_CONTAINER FROM PICKUPCONTAINERS WHERE patprocdreqdet.PPC_CODE = PICKUPCONTAINERS.PPC_CODE) AS PickContainer, "
            ' NVL(TRIM(...),'L') gives 'L' for a null or all-blank priority, because Oracle treats
            ' a trimmed empty string as null. nvl2 gives 'Y' when BMC_SLNO has any value and 'N'
            ' otherwise. PRC_CANCEL defaults to 'N'.
            strSql = strSql & "              USC_PICKUPUSERCODE AS PickBy,TO_CHAR(USD_PICKUPDATE,'DD/MM/YYYY HH12:MI AM') AS PickDate,NVL(TRIM(PROCEDURE_PRIORITY),'L') AS Priority,1 as Saved,0 as Removed,0 as Edited,nvl2(PATPROCDREQDET.BMC_SLNO,'Y','N') BMC_SLNO,PAC_MARK,nvl(PRC_CANCEL,'N') PRC_CANCEL,To_Char(PRD_DATE,'dd/MM/yyyy') Futuredate ,"
            strSql = strSql & "  pkc_desc,PATPROCDREQMST.pk_code "
            strSql = strSql & "    FROM  PATPROCDREQDET, PATPROCDREQMST,packagemaster     "
            ' The (+) join keeps requests without a package, leaving pkc_desc null for them. A
            ' Nothing request number is bound as an empty string.
            strSql = strSql & "             WHERE PATPROCDREQDET.PR_SLNO = PATPROCDREQMST.PR_SLNO and PATPROCDREQMST.pk_code=packagemaster.pk_code(+) and  PATPROCDREQDET.PR_SLNO = ?"
            cmd.Parameters.AddWithValue("?", If(_ReqNO, ""))

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            Return dtResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists every stock detail row under the hospital code, joined to blood group, component,
    ''' optional RBC type and rack. Ages and expiry counts are measured from the database's SYSDATE.
    ''' </summary>
    Public Function BloodStockSituationDetails(ByVal MHCODE As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim ResultTable As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSql = "SELECT "
            strSql = strSql & " D.BCSH_BG_CODE BLOODGROUPCODE, "
            strSql = strSql & " TRUNC (D.BCSD_BLEEDDATE) BLEEDEDDATE, "
            ' Whole days since bleeding, for example 3 for a bag bled three days ago, with 0 when
            ' the bleed date is null. DAYSTOEXPIRE becomes negative once a bag has expired, for
            ' example -1 for a bag that expired yesterday.
            strSql = strSql & " NVL(TRUNC (SYSDATE) - TRUNC (D.BCSD_BLEEDDATE),0) BLEEDAFTERDAYS, "
            strSql = strSql & " G.BGC_ALIAS BLOODGROUPNAME, "
            strSql = strSql & " D.BCSD_FINALBAGNO BAGNO, "
            strSql = strSql & " C.BCC_COMPONENTNAME COMPONENTNAME, "
            strSql = strSql & " D.BCSD_COMPONENT COMPONENTCODE, "
            strSql = strSql & " D.BCSD_TYPE TYPECODE, "
            strSql = strSql & " INITCAP (T.BRT_TYPENAME) TYPENAME, "
            strSql = strSql & " D.BCSD_SEGMENTNO SEGMENTNO, "
            strSql = strSql & " D.BCSH_LOTNO LOTNO, "
            strSql = strSql & " D.BCSD_BLOODVOLUME BLOODVOLUME, "
            strSql = strSql & " DECODE (D.BCSH_OSOBSCREENING, 'Y', 'Yes', 'No') SCREENSTATUS, "
            strSql = strSql & " TO_CHAR (D.BCSH_EXPIRYDATE, 'dd/MM/yyyy') EXPIRYDATE, "
            strSql = strSql & " TRUNC (D.BCSH_EXPIRYDATE) - TRUNC (SYSDATE) DAYSTOEXPIRE, "
            strSql = strSql & " D.BCSD_RACKID RACKCODE, "
            strSql = strSql & " R.BBRC_RACKNAME RACKNAME, "
            strSql = strSql & " INITCAP (D.BCSD_REMARKS) REMARKS, "
            strSql = strSql & " H.BCSH_CATEGORY STOCKTYPE "
            strSql = strSql & "FROM "
            strSql = strSql & " BLOODCOMPONENTSTOCKHEADER H, BLOODCOMPONENTSTOCKDETAIL D, "
            strSql = strSql & " BLOODGROUP G,BLOODCOMPONENT C,BLOODRBCTYPES T,BLOODBANKRACKS R "
            ' The single parameter is added right after its placeholder. The remaining conditions
            ' are plain joins, so the placeholder count stays at one.
            strSql = strSql & "WHERE H.MH_CODE=?  and "
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            strSql = strSql & " D.BCSD_HEADERCODE = H.BCSH_PROCESSCODE "
            strSql = strSql & " AND G.BG_CODE = D.BCSH_BG_CODE "
            strSql = strSql & " AND C.BC_CODE = D.BCSD_COMPONENT "
            strSql = strSql & " AND D.BCSD_TYPE = T.BRT_TYPECODE(+) "
            ' This is an inner join, so stock rows whose rack id has no BLOODBANKRACKS row are
            ' left out. The type join at the line above is outer.
            strSql = strSql & " AND R.BBRC_RACKID = D.BCSD_RACKID "
            ' The oldest bleedings come first, ordered by the computed BLEEDAFTERDAYS alias, and
            ' ties are ordered by blood group alias.
            strSql = strSql & "ORDER BY "
            strSql = strSql & "BLEEDAFTERDAYS DESC, "
            strSql = strSql & "BLOODGROUPNAME ASC"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            Return ResultTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
