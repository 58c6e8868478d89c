' Data-access methods on the partial LabPortalDAL class read and write billing, customer,
' user-password and referral-doctor rows through OleDb. Each public method opens its own
' connection from AppSettings.GetConnectionString, builds SQL text with positional "?"
' placeholders, adds parameters in the same order those placeholders appear, runs the command, and
' disposes command and connection in Finally. Write methods run their statements inside one
' transaction that commits only after every statement succeeds and rolls back on an exception.
' Failures are logged through AppSettings.SaveTextToFile with the current request URL, then
' rethrown, returned as Nothing or returned as False depending on the method.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web

Partial Public Class LabPortalDAL

#Region "LAB TestStatus"

    ''' <summary>
    ''' Returns at most ten (PDC_DESC, CNT) rows for one hospital code, taken from a UNION ALL of
    ''' billed-detail counts and entered-scan counts, highest count first. The two branches are not
    ''' summed, so one description can appear twice, once from each branch. DayType "D" filters one
    ''' day, "M" and "W" filter rolling windows, and any other value adds no date filter.
    ''' </summary>
    Public Function GetTopTests(RHCode As Object, DayType As String, ProcessDate As Date) As DataTable
        Dim sqlstring As String = ""
        Dim dt As New DataTable
        Dim datenow As Date = Date.Now
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim db As New ClassDbFunctions
        Try
            cnsql.ConnectionString = _appsetting.GetConnectionString()
            cnsql.Open()
            com.Connection = cnsql

            ' The outer SELECT wraps the union so that ORDER BY CNT DESC runs before ROWNUM<=10;
            ' Oracle assigns ROWNUM before ORDER BY in the same query block, so without the
            ' wrapper the ten rows would not be the top ten.
            sqlstring &= "SELECT * "
            sqlstring &= "FROM ("
            '=========== QUERY FOR TEST=======
            sqlstring &= "  ( SELECT PRODESCRIPTION.PDC_DESC PDC_DESC, "
            ' Counts every matching bill-detail line, so a test billed on three bills, or three
            ' times on one bill, contributes 3.
            sqlstring &= "    COUNT(BILLDETL.pd_code) CNT "
            sqlstring &= "  FROM BILLMAST, "
            sqlstring &= "    BILLDETL, "
            sqlstring &= "    PRODESCRIPTION "
            sqlstring &= "  WHERE BILLMAST.BMC_SLNO                 =BILLDETL.BMC_SLNO "
            sqlstring &= "  AND PRODESCRIPTION.PD_CODE                  =BILLDETL.PD_CODE "
            sqlstring &= " AND BILLMAST.RH_CODE          =? "
            ' This value binds to the first "?" in the text; the date filters below are inlined
            ' literals and add no parameters, so the second branch's "?" takes the second
            ' parameter. A Nothing code is sent as an empty string.
            com.Parameters.AddWithValue("?", If(RHCode, ""))
            Select Case DayType
                Case "D"


                    ' DateTime.MinValue is the caller's signal for "no date given", and it falls
                    ' back to today on the database clock.
                    If ProcessDate <> DateTime.MinValue Then

                        ' Invariant-culture formatting keeps day and month in the order the
                        ' 'dd/MM/yyyy' mask expects whatever the thread culture; the range runs
                        ' from 00:00:00 to 23:59:59 of that day, both ends inclusive.
                        sqlstring &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sqlstring &= "       AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else

                        ' Formatting SYSDATE to text and parsing it back drops the time of day, so
                        ' the range covers the whole current day by the database server's clock,
                        ' not the web server's.
                        sqlstring &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sqlstring &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "


                    End If

                Case "M"
                    ' SYSDATE-30 steps back 30 days, so the window runs from midnight 30 days ago
                    ' through the end of today, which is 31 calendar days counted inclusively.
                    sqlstring &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sqlstring &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "

                Case "W"
                    ' Same pattern with 7, which gives 8 calendar days including today.
                    sqlstring &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sqlstring &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select
            sqlstring &= "  GROUP BY PRODESCRIPTION.PDC_DESC )"
            '=========== UNION ALL=======
            sqlstring &= " UNION ALL"
            ' The second branch counts scan-result rows instead of bill lines, limited to
            ' procedures whose category type is 'R', rows without a sub-code, and scans flagged as
            ' entered.
            sqlstring &= "  (SELECT PRODESCRIPTION.PDC_DESC PDC_DESC, "
            sqlstring &= "    COUNT(*) CNT "
            sqlstring &= "  FROM BILLMAST, "
            sqlstring &= "    BILLDETL, "
            sqlstring &= "    SCANRESULT, "
            sqlstring &= "    PRODESCRIPTION, "
            sqlstring &= "  PROCATEGORY, "
            sqlstring &= "  PROGROUP "
            sqlstring &= "  WHERE BILLMAST.BMC_SLNO                 =BILLDETL.BMC_SLNO "
            sqlstring &= "  AND BILLDETL.BMC_SLNO                   = SCANRESULT.BMC_SLNO "
            ' SCANRESULT.PD_CODE is matched both to PRODESCRIPTION here and to BILLDETL below, so
            ' each scan counts only against the detail line for the same procedure on the same
            ' bill.
            sqlstring &= "  AND SCANRESULT.PD_CODE                  = PRODESCRIPTION.PD_CODE "

            sqlstring &= "AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            sqlstring &= "AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            sqlstring &= "AND PROCATEGORY.PCC_TYPE      ='R' "
            sqlstring &= "AND SCANRESULT.TSC_PDCODESUB IS NULL "


            sqlstring &= "  AND SCANRESULT.PD_CODE                  =BILLDETL.PD_CODE "
            sqlstring &= " AND BILLMAST.RH_CODE          =? "
            ' The second parameter carries the same hospital code and must stay after the first
            ' one, because OleDb binds by position and ignores the "?" name.
            com.Parameters.AddWithValue("?", If(RHCode, ""))
            Select Case DayType
                Case "D"
                    If ProcessDate <> DateTime.MinValue Then
                        sqlstring &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sqlstring &= "       AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        sqlstring &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sqlstring &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "

                    End If

                Case "M"
                    sqlstring &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sqlstring &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "

                Case "W"
                    sqlstring &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sqlstring &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select

            ' NVL treats a null flag as 'N', so only rows explicitly marked 'Y' are counted.
            sqlstring &= "  AND NVL(SCANRESULT.SCAN_ENTERED,'N') ='Y' "
            sqlstring &= "  GROUP BY PRODESCRIPTION.PDC_DESC )"
            sqlstring &= "  ORDER BY CNT DESC "
            sqlstring &= "  ) "
            sqlstring &= "WHERE rownum<=10"

            com.CommandText = sqlstring
            ' DataTable.Load consumes the reader fully; the Using block closes the reader before
            ' Finally disposes the connection.
            Using rd As OleDbDataReader = com.ExecuteReader
                dt.Load(rd)
            End Using
            Return dt

        Catch ex As Exception
            ' After logging, callers get a new plain Exception carrying only the message text.
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try
    End Function
#End Region

#Region "Customer"
    ''' <summary>
    ''' Returns active customers as Name, CustID and RH_CODE, where a null status counts as
    ''' inactive, optionally narrowed to one hospital code. On failure it logs and returns Nothing,
    ''' so callers must check for Nothing before using the table.
    ''' </summary>
    Public Function GetCustomer(Optional rhcode As String = "") As DataTable
        Dim sqlstring As String = ""
        Dim dt As New DataTable
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim db As New ClassDbFunctions
        Try
            cnsql.ConnectionString = _appsetting.GetConnectionString()
            cnsql.Open()
            com.Connection = cnsql

            sqlstring = "select Cuc_name Name,CU_code CustID,RH_CODE from customer where nvl(cuc_status,'N')='Y' "

            ' VB's Trim and Len treat Nothing as an empty string, so Nothing, "" or all-blank
            ' input skip the filter and return every active customer.
            If Len(Trim(rhcode)) > 0 Then
                sqlstring &= "and  RH_CODE=?"
                com.Parameters.AddWithValue("?", rhcode)
            End If
            com.CommandText = sqlstring
            Using rd As OleDbDataReader = com.ExecuteReader
                dt.Load(rd)
            End Using
            Return dt
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Despite its name, this inserts nothing: it sets RH_CODE on the existing CUSTOMER row whose
    ''' CU_CODE matches. The connection and transaction are opened before Try, so a failure to
    ''' connect reaches the caller as an exception instead of a False result.
    ''' </summary>
    Public Function AddCustomer(customerCode As String, referanceHospital As String) As Boolean
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim sqlTran As OleDbTransaction
        Dim sqlstring As String = ""
        Dim DataEntered As Integer
        cnsql.ConnectionString = _appsetting.GetConnectionString()
        cnsql.Open()
        com.Connection = cnsql
        sqlTran = cnsql.BeginTransaction
        com.Transaction = sqlTran

        DataEntered = 0


        Try
            ' VB's And evaluates both sides, and both are safe with Nothing. If either code is
            ' blank, no statement runs, yet the empty transaction still commits and the method
            ' returns True.
            If Len(Trim(customerCode)) > 0 And Len(Trim(referanceHospital)) > 0 Then

                sqlstring = "UPDATE CUSTOMER SET RH_CODE=? WHERE CU_CODE=?"
                com.Parameters.Clear()
                ' Parameter order follows placeholder order: the SET value first, then the WHERE
                ' key.
                com.Parameters.AddWithValue("?", referanceHospital)
                com.Parameters.AddWithValue("?", customerCode)
                com.CommandText = sqlstring
                com.ExecuteNonQuery()
            End If

            ' The number of rows affected is not checked, so an unknown customer code still yields
            ' True.
            sqlTran.Commit()
            cnsql.Close()
            Return True
        Catch ex As Exception
            sqlTran.Rollback()
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try
    End Function
#End Region
#Region "FOR CHANGE PASSWORD"

    ''' <summary>
    ''' Stores the DTO's LPC_password value exactly as supplied into the LABPORTALUSER row keyed by
    ''' LPN_SLNO, in its own transaction. It returns True even when no row matches the key, and
    ''' returns False after a rollback on any exception.
    ''' </summary>
    Public Function SaveNewPassword(_LpUser As LabPortalUserDto) As Boolean
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim sqlTran As OleDbTransaction
        Dim sqlstring As String = ""
        cnsql.ConnectionString = _appsetting.GetConnectionString()
        cnsql.Open()
        com.Connection = cnsql
        sqlTran = cnsql.BeginTransaction
        com.Transaction = sqlTran
        Try

            sqlstring = "UPDATE LABPORTALUSER SET LPC_password=? " &
                        "WHERE LPN_SLNO=? "
            com.Parameters.AddWithValue("?", If(_LpUser.LPC_password, ""))
            ' The key is bound in its string form and falls back to an empty string when CStr
            ' yields Nothing.
            com.Parameters.AddWithValue("?", If(CStr(_LpUser.LPN_SLNO), ""))
            com.CommandText = sqlstring
            com.ExecuteNonQuery()

            sqlTran.Commit()
            cnsql.Close()
            Return True
        Catch ex As Exception
            sqlTran.Rollback()
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try
    End Function

#End Region

#Region "Labbilling"
    ''' <summary>
    ''' Returns at most 50 active procedures for one mhcode, with rate, category and CPT code,
    ''' ordered by description and optionally filtered by a search term. Returns Nothing after
    ''' logging on failure.
    ''' </summary>
    Public Function LabBilling_GetProcedure(mhcode As String, Optional searchval As String = "") As DataTable
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim db As New ClassDbFunctions
        Try

            Dim dt As New DataTable
            Dim sqlstring As String = ""
            Dim dt2 As New DataTable
            cnsql.ConnectionString = _appsetting.GetConnectionString()
            cnsql.Open()
            com.Connection = cnsql

            sqlstring = "select * from (Select Slno,Pd_Code,Pdc_Desc,Pdc_Alias, Pdn_Rate, "
            sqlstring &= " Pcc_Desc,  Cpt_Code From ( "
            ' ROW_NUMBER runs in the innermost query, ordered by PD_CODE and before any search
            ' filter, so Slno is the position in the full list for that mhcode, not in the
            ' filtered result.
            sqlstring &= " SELECT ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pd_code ASC)  AS Slno , "
            sqlstring &= " VW_PRODESCRIPTION.PD_CODE, VW_PRODESCRIPTION.PDC_DESC,  "
            sqlstring &= "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
            ' A procedure with alias "X" and CPT code "C1" comes back with PDC_ALIAS "(C1)X"; with
            ' no CPT code the alias is returned unchanged.
            sqlstring &= " else ('('  || VW_PRODESCRIPTION.CPT_CODE || ')' ||VW_PRODESCRIPTION.PDC_ALIAS )end  PDC_ALIAS, "
            ' A missing rate becomes 0 and a missing CPT code becomes a single space, so callers
            ' get no nulls in these two columns.
            sqlstring &= "  Nvl(VW_PRODESCRIPTION.PDN_RATE,0) PDN_RATE,procategory.PCC_DESC,nvl(VW_PRODESCRIPTION.CPT_CODE,' ') CPT_CODE "
            sqlstring &= " FROM VW_PRODESCRIPTION ,procategory,progroup     "
            sqlstring &= " WHERE  procategory.pc_code =progroup.pc_code  and progroup.pg_code =VW_PRODESCRIPTION.pg_code  "
            sqlstring &= " and VW_PRODESCRIPTION.PDC_STATUS = 'Y'  "
            sqlstring &= "and VW_PRODESCRIPTION.MH_CODE=?  "
            com.Parameters.AddWithValue("?", If(mhcode, ""))
            sqlstring &= " ) "

            ' A Nothing search value throws here; the exception is caught, logged and turned into
            ' a Nothing result.
            If searchval.Trim.Length > 0 Then
                sqlstring &= " Where (Pdc_Desc Like ?"
                ' Both LIKE placeholders get the same upper-cased pattern, for example "cbc"
                ' becomes "%CBC%". Oracle LIKE is case-sensitive, so matches depend on the stored
                ' text being upper case. Binding order is mhcode, then description, then code.
                com.Parameters.AddWithValue("?", "%" & searchval.ToUpper & "%")
                sqlstring &= " OR Pd_Code Like ?)  "
                com.Parameters.AddWithValue("?", "%" & searchval.ToUpper & "%")
                sqlstring &= "Order By Pdc_Desc Asc "
            Else
                sqlstring &= "Order By Pdc_Desc Asc "
            End If

            ' ROWNUM is applied outside the ordered query, so the 50 rows kept are the first 50 by
            ' description.
            sqlstring &= ") where Rownum <= 50 "
            com.CommandText = sqlstring
            Using rd As OleDbDataReader = com.ExecuteReader
                dt2.Load(rd)
            End Using
            cnsql.Close()

            Return dt2
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves one procedure request in a single transaction and then calls SaveToLptestStatus with
    ''' its number. An empty PR_Slno allocates a new number. A given PR_Slno deletes that request's
    ''' detail and master rows and writes them again from the list. Exceptions are logged and
    ''' rethrown with a message chosen from the database error text.
    ''' </summary>
    Public Sub SaveBillingDetail(PR_Slno As String, _labBillingDtoList As List(Of LabBillingDto), Optional RegenerateSlno As String = "")
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim db As New ClassDbFunctions
        Dim sqlTran As OleDbTransaction
        Dim PR_Slnos As String = ""
        Dim sqlstring As String = ""
        Dim DataEntered As Integer = 0

        Try
            cnsql.ConnectionString = _appsetting.GetConnectionString()
            cnsql.Open()
            com.Connection = cnsql
            sqlTran = cnsql.BeginTransaction
            com.Transaction = sqlTran

            ' Nothing or an empty string means a new request.
            If String.IsNullOrEmpty(PR_Slno) Or PR_Slno = "" Then
                ' The numbering function receives the four-digit current year from the database
                ' clock and the session's HoCode, and NVL turns a null result into 0. A missing
                ' HoCode session value makes ToString throw, which rolls back and surfaces as
                ' "Failed to Save Data.".
                sqlstring = " Select  NVL(gen_procd_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),?),0) from dual"
                com.Parameters.Clear()
                com.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                com.CommandText = sqlstring
                com.ExecuteNonQuery()
                ' ExecuteScalar's Object result is converted to a string and used as the request
                ' number for every insert below and for SaveToLptestStatus.
                PR_Slnos = com.ExecuteScalar
            Else
                PR_Slnos = PR_Slno
                ' Detail rows are deleted before their master row and inserted after it, so detail
                ' rows never exist without their master inside the transaction.
                sqlstring = " Delete from Patprocdreqdet "
                sqlstring &= "WHERE  Pr_Slno = ?    "
                com.Parameters.Clear()
                com.Parameters.AddWithValue("?", PR_Slnos)
                com.CommandText = sqlstring
                com.ExecuteNonQuery()

                sqlstring = " Delete from Patprocdreqmst "
                sqlstring &= "WHERE  Pr_Slno = ?    "
                com.Parameters.Clear()
                com.Parameters.AddWithValue("?", PR_Slnos)
                com.CommandText = sqlstring
                com.ExecuteNonQuery()
            End If


            For Each _labBillingDto As LabBillingDto In _labBillingDtoList
                With _labBillingDto
                    ' The master row is written only on the first pass, so doctor, patient, user,
                    ' priority, hospital and package codes come from the first DTO only. An empty
                    ' list inserts nothing; with an existing PR_Slno, this leaves that request
                    ' deleted once the transaction commits.
                    If DataEntered = 0 Then
                        sqlstring = "  insert into patprocdreqmst    "
                        sqlstring &= "  (PR_SLNO, PRD_DATE,  DO_CODE, PT_NO,  US_CODE,PRC_PRIORITY,PRC_MHCODE,PRC_MODULE,PRC_RHCODE,PRC_RFDOCODE,PK_CODE)  "
                        sqlstring &= " values "
                        ' PRD_DATE is taken from sysdate; the ten placeholders match the ten
                        ' parameters below in column order.
                        sqlstring &= " ( ?,sysdate,?,?, "
                        sqlstring &= " ? ,?,?,? ,?,?,?  ) "
                        com.Parameters.Clear()
                        com.Parameters.AddWithValue("?", If(PR_Slnos, ""))
                        com.Parameters.AddWithValue("?", If(.DO_CODE, ""))
                        com.Parameters.AddWithValue("?", If(.PT_NO, ""))
                        com.Parameters.AddWithValue("?", If(.US_CODE, ""))
                        com.Parameters.AddWithValue("?", If(.PRC_PRIORITY, ""))
                        com.Parameters.AddWithValue("?", If(.PRC_MHCODE, ""))
                        com.Parameters.AddWithValue("?", If(.PRC_MODULE, ""))
                        com.Parameters.AddWithValue("?", If(.PRC_RHCODE, ""))
                        com.Parameters.AddWithValue("?", If(.PRC_RFDOCODE, ""))
                        com.Parameters.AddWithValue("?", If(.PK_CODE, ""))

                        com.CommandText = sqlstring
                        com.ExecuteNonQuery()
                    End If

                    ' PRD_ENTdate is the literal sysdate, so the eighth parameter, PRC_PRIORITY,
                    ' binds to PROCEDURE_PRIORITY. Detail rows reuse the request number and the
                    ' DTO's own mhcode, module and user.
                    sqlstring = " Insert into patprocdreqdet(PR_SLNO, PD_CODE, PRN_QTY,PRN_ITEMSLNO,PDC_MHCODE,PRC_MODULE,us_code	,PRD_ENTdate,PROCEDURE_PRIORITY) "
                    sqlstring &= "values( "
                    sqlstring &= "?,"
                    sqlstring &= "?,"
                    sqlstring &= "?,?,?,"
                    sqlstring &= "?,"
                    sqlstring &= "?,"
                    sqlstring &= " sysdate,? )"
                    com.Parameters.Clear()
                    com.Parameters.AddWithValue("?", If(PR_Slnos, ""))
                    com.Parameters.AddWithValue("?", If(.PD_CODE, ""))
                    com.Parameters.AddWithValue("?", If(.PRN_QTY, ""))
                    com.Parameters.AddWithValue("?", If(.PRN_ITEMSLNO, ""))
                    com.Parameters.AddWithValue("?", If(.PRC_MHCODE, ""))
                    com.Parameters.AddWithValue("?", If(.PRC_MODULE, ""))
                    com.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    com.Parameters.AddWithValue("?", If(.PRC_PRIORITY, ""))
                    com.CommandText = sqlstring
                    com.ExecuteNonQuery()

                    ' The counter tracks rows written so far; only its zero-versus-nonzero state
                    ' is used above.
                    DataEntered += 1
                End With
            Next
            If RegenerateSlno <> "" Then
                ' RegenerateSlno is bound as one value, so the IN list compares pr_slno against
                ' that single string.
                sqlstring = "update lpsamplecollection set SMC_REGENERATED='Y' where pr_slno in (?)"
                com.Parameters.Clear()
                com.Parameters.AddWithValue("?", RegenerateSlno)
                com.CommandText = sqlstring
                com.ExecuteNonQuery()

            End If
            ' The commit comes before SaveToLptestStatus, so the request rows are already saved
            ' when that method reads them by number.
            sqlTran.Commit()
            cnsql.Close()

            'fetch from patprocdreqmst and insert into lptestStatus Table
            SaveToLptestStatus(PR_Slnos)

        Catch ex As Exception
            ' The transaction may still be Nothing if opening the connection failed, hence the
            ' guard.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The database message text picks the caller-facing message: the request-master key
            ' name maps to a unique-key message and the patient-log trigger name maps to a missing
            ' default-doctor message. The original exception is kept as the inner exception in
            ' every case.
            If ex.Message.Contains("SYSATROMT.PR_PATPROCDREQMST") Then
                Throw New Exception("Unique Key Violation Found.", ex)
            ElseIf ex.Message.Contains("SYSATROMT.TGR_PATIENTLOGPROCREQSTATUS") Then
                Throw New Exception("Default Doctor Not Found.", ex)
            Else
                Throw New Exception("Failed to Save Data.", ex)
            End If

        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try
    End Sub
#End Region

#Region "LAB BILLING-LOOKUP"

    ''' <summary>
    ''' Keeps the first two characters and increments the remaining digits; the result is padded to
    ''' at least eight digits. For example, "AB99999999" becomes 100000000 and returns
    ''' "AB100000000", which is nine digits wide. Input shorter than two characters throws
    ''' ArgumentOutOfRangeException, and a non-numeric tail throws FormatException.
    ''' </summary>
    Private Function GenerateNextNumber(ByVal inputString As String) As String
        ' Extract the numeric part from the input string
        ' Assuming InvNumber format is XX99999999
        ' e.g., if inputString = "MR00000011" it returns "MR00000012"
        ' e.g., if inputString = "MR00000019" it returns "MR00000020"
        Dim prefix As String = inputString.Substring(0, 2)
        ' Integer.Parse throws OverflowException above 2147483647; any eight-digit tail fits.
        Dim numberPart As Integer = Integer.Parse(inputString.Substring(2))

        ' Increment the number
        Dim nextNumber As Integer = numberPart + 1

        ' Pad the incremented number to maintain the format XX99999999
        Dim paddedNextNumber As String = prefix & nextNumber.ToString("D8")

        Return paddedNextNumber
    End Function

    ''' <summary>
    ''' Returns up to 50 distinct active referral doctors ordered by name. Each filter that is
    ''' present narrows the list: hospital code, name substring (upper-cased) and exact DO_CODE.
    ''' Parameters are added in the same order as their placeholders. A Nothing rhcode or
    ''' DefaultDoctor throws, and that is logged and rethrown.
    ''' </summary>
    Public Function GetRefDoctor(rhcode As String, Optional filter As String = "", Optional DefaultDoctor As String = "") As DataTable
        Dim _appsetting As New AppSettings()
        Dim cnsql As New OleDbConnection()
        Dim com As New OleDbCommand()
        Dim dt As New DataTable
        Dim SqlString As String = ""


        Try
            cnsql.ConnectionString = _appsetting.GetConnectionString()
            cnsql.Open()
            com.Connection = cnsql

            SqlString = " select distinct REFDOCTOR.DO_CODE ,REFDOCTOR.DOC_NAME  from refdoctor  "
            SqlString &= "where    REFDOCTOR.DOC_STATUS ='Y' "
            If rhcode.Length > 0 Then
                SqlString &= " AND REFDOCTOR.RH_CODE =? "
                com.Parameters.AddWithValue("?", rhcode)
            End If
            If filter.Trim.Length > 0 Then
                SqlString &= " And REFDOCTOR.DOC_NAME like ?"
                com.Parameters.AddWithValue("?", "%" & filter.ToUpper & "%")
            End If
            If DefaultDoctor.Length > 0 Then
                SqlString &= "  AND REFDOCTOR.DO_CODE=?"
                com.Parameters.AddWithValue("?", DefaultDoctor)
            End If
            SqlString &= "  ORDER BY REFDOCTOR.DOC_NAME "
            ' Wrapping the ordered query lets ROWNUM keep the first 50 names alphabetically,
            ' rather than 50 arbitrary rows sorted afterwards.
            SqlString = "SELECT * FROM (" & SqlString & ") WHERE ROWNUM <= 50"

            com.CommandText = SqlString

            dt.Clear()
            Using ReadData As OleDbDataReader = com.ExecuteReader
                dt.Load(ReadData)
            End Using
            cnsql.Close()
            Return dt


        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception beneath the short "Failed "
            ' message.
            Throw New Exception("Failed ", ex)
        Finally
            com.Dispose()
            cnsql.Dispose()
        End Try
    End Function

#End Region

End Class
