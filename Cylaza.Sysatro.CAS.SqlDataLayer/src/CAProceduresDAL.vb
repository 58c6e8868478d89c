' Reads hospital billing data from an Oracle database through OLE DB and returns it to callers as
' DataTables or single strings. Each public method works on its own: it opens a connection from
' AppSettings.GetConnectionString, builds its SQL text, reads the rows or a scalar, and disposes
' the command and connection in Finally. Several queries are scoped by the session value "hoCode",
' so they need a current HTTP request with session state. The RPC_SLNO column returned by
' GetPatientsBills is the key that GetPatientBillMaster and GetPatientBillDetails filter on. On
' any error a method logs through AppSettings.SaveTextToFile and returns Nothing, except
' CA_GetVisitNo.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreComponents

''' <summary>
''' The class has no fields. Every call creates its own AppSettings, connection and command, so an
''' instance carries no state from one call to the next.
''' </summary>
Public Class CAProceduresDAL
    ''' <summary>
    ''' Lists active products for mhcode in the unit looked up from the session "hoCode". Each row
    ''' gets a scheme-specific description and an insured flag for schemecode, and the list can be
    ''' narrowed by SearchVal. Two statements run on one connection: the first fetches the unit code
    ''' and the second runs the main query with it.
    ''' </summary>
    Public Function CA_GetProcedure(ByVal mhcode As String, ByVal schemecode As String, Optional ByVal SearchVal As String = "") As DataTable
        Dim StrProc As String = ""
        Dim dt As New DataTable
        Dim spobject As New AppSettings
        Dim objConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim ouname As String = ""
        Try
            ' Oracle treats '' as NULL, and an equality test against NULL never matches. An empty
            ' scheme code is therefore replaced by the literal '0000', which gives the scheme
            ' outer joins a real value to compare.
            If schemecode = "" Then
                schemecode = "0000"
            End If
            ' The connection is opened per call. Disposing it in Finally also closes it, so
            ' methods that never call Close still release it.
            objConn.ConnectionString = spobject.GetConnectionString()
            objConn.Open()
            cmd.Connection = objConn
            ' "?" is a positional OLE DB placeholder: values are bound in the order they are
            ' added, not by name.
            StrProc = " SELECT OPC_OUCODE FROM VW_OPPARAM WHERE VW_OPPARAM.MH_CODE=? "
            cmd.CommandText = StrProc
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ' ExecuteScalar returns the first column of the first row. If VW_OPPARAM has no row
            ' for the session value, ouname becomes Nothing, the later ouname.Trim throws, and the
            ' Catch turns that into a Nothing result.
            ouname = cmd.ExecuteScalar()
            ' The same command object runs the main statement. Clearing it stops the unit lookup's
            ' value from travelling with a statement that has no placeholder.
            cmd.Parameters.Clear()
            StrProc = " SELECT VW_PRODESCRIPTION.PD_CODE, "
            ' When no SCHEMEDETL row joins, or its SCHEME_DESC is null or '0', NVL yields '0' and
            ' DECODE picks the product's own PDC_DESC. Otherwise the scheme description is
            ' returned under the same column name.
            StrProc = StrProc & "         DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
            StrProc = StrProc & "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
            StrProc = StrProc & "                 SCHEMEDETl.SCHEME_DESC) PDC_DESC, "
            StrProc = StrProc & "         VW_PRODESCRIPTION.PDC_ALIAS, "
            StrProc = StrProc & "         VW_PRODESCRIPTION.PDN_RATE, "
            StrProc = StrProc & "         PROCATEGORY.BL_CODE, "
            StrProc = StrProc & "         PROGROUP.PG_CODE, "
            ' insured is 'Y' exactly when the outer join to SCHEMEOP found a row, because PD_CODE
            ' is then non-null. SC_APPROVALREQ reads 'N' when null.
            StrProc = StrProc & "         DECODE (NVL (SCHEMEOP.PD_CODE, 'N'), 'N', 'N', 'Y') insured, "
            StrProc = StrProc & "         NVL (SC_APPROVALREQ, 'N') SC_APPROVALREQ "
            StrProc = StrProc & "    FROM VW_PRODESCRIPTION, "
            StrProc = StrProc & "         procategory, "
            StrProc = StrProc & "         progroup, "
            StrProc = StrProc & "         SCHEMEDETL, "
            StrProc = StrProc & "         SCHEMEOP "
            StrProc = StrProc & "   WHERE     procategory.pc_code = progroup.pc_code "
            StrProc = StrProc & "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code "
            StrProc = StrProc & "         AND VW_PRODESCRIPTION.PDC_STATUS = 'Y' "
            ' (+) marks Oracle outer joins: a product is kept even when the scheme tables have no
            ' row for it, and their columns come back null.
            StrProc = StrProc & "         AND SCHEMEDETl.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
            ' Each concatenated value has its single quotes doubled so it stays one literal. For
            ' example, O'Neil becomes 'O''Neil'.
            StrProc = StrProc & "         AND SCHEMEDETl.SC_CODE(+) = '" & Replace(schemecode, "'", "''") & "' "
            StrProc = StrProc & "         AND SCHEMEOP.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
            StrProc = StrProc & "         AND SCHEMEOP.SC_CODE(+) = '" & Replace(schemecode, "'", "''") & "' "
            ' A product with no SCHEMEOP row has a null status, which NVL counts as 'Y', so it is
            ' kept. A product whose SCHEMEOP row for this scheme has any other status is dropped.
            StrProc = StrProc & "         AND NVL (SCHEMEOP.SC_STATUS, 'Y') = 'Y' "
            StrProc = StrProc & "         AND VW_PRODESCRIPTION.mh_code = '" & Replace(mhcode, "'", "''") & "' "
            StrProc = StrProc & "         AND SCHEMEOP.SCC_MHCODE(+) = '" & Replace(mhcode, "'", "''") & "' "
            ' The unit code from the first query is trimmed, so surrounding spaces are not part of
            ' the compared literal.
            StrProc = StrProc & "        AND VW_prodescription.ou_code = '" & Replace(ouname.Trim, "'", "''") & "' "
            ' This filter is added even when SearchVal is empty: '%%' then matches every non-null
            ' description. A SELECT alias is not visible in WHERE, so PDC_DESC here is a source
            ' column, not the scheme-substituted value. SearchVal is used as typed, and the match
            ' is case-sensitive.
            StrProc = StrProc & "          AND PDC_DESC LIKE '%" & Replace(SearchVal, "'", "''") & "%'"
            ' Sorting uses the same DECODE as the select list, so rows are ordered by the
            ' description the caller sees.
            StrProc = StrProc & "ORDER BY DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
            StrProc = StrProc & "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
            StrProc = StrProc & "                 SCHEMEDETl.SCHEME_DESC) ASC "
            cmd.CommandText = StrProc
            ' Load reads the whole result into the table. The reader is disposed before the
            ' connection closes.
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            ' The log entry holds the class, method, message and request URL. Callers receive
            ' Nothing rather than an empty table and must test for it. Logging reads
            ' HttpContext.Current, so it expects a live request.
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of discount authorities whose DAC_STATUS is 'Y', ordered by
    ''' description.
    ''' </summary>
    Public Function GetDiscAuthorityList(Optional ByVal Searchval As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""
        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            StrProc = "SELECT  DISCOUNTAUTHORITY.DA_CODE,"
            StrProc &= "  DISCOUNTAUTHORITY.DAC_DESC  "
            StrProc &= "  FROM   DISCOUNTAUTHORITY "
            StrProc &= " WHERE (DISCOUNTAUTHORITY.DAC_STATUS = 'Y') "
            ' The search text is upper-cased and wrapped in % for a match anywhere: "sen" becomes
            ' LIKE '%SEN%'. The comparison itself is case-sensitive, so only upper-case stored
            ' text matches.
            If (Searchval <> "") Then
                StrProc &= "   AND (DISCOUNTAUTHORITY.DAC_DESC LIKE '%" & Searchval.ToUpper().Replace("'", "''") & "%')"
            End If
            StrProc &= "  ORDER BY  DISCOUNTAUTHORITY.DAC_DESC ASC "

            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using

            Return dt
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For one counter, returns its CollBill flag (CNC_COLLBILL, or 'N' when null), its BL_CODE and
    ''' that bill series' description. Because BILLSL is inner-joined, a counter whose BL_CODE has
    ''' no BILLSL row gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetCollPrint(ByVal CounterCode As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""

        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim retval As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            StrProc = " SELECT nvl(CNC_COLLBILL,'N') CollBill,OPCOUNTER.BL_CODE,BILLSL.BLC_DESC FROM OPCOUNTER,BILLSL WHERE OPCOUNTER.CN_CODE='" & Replace(CounterCode, "'", "''") & "' "
            StrProc = StrProc & " and OPCOUNTER.BL_CODE=BILLSL.BL_CODE "

            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using

            Return dt
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient's PTC_PATIENT value, with NVL giving 'N' when it is null. An unknown
    ''' PT_NO makes ExecuteScalar return Nothing, which looks the same as the error result.
    ''' </summary>
    Public Function GetRPCPatient(ByVal PatientId As String) As String
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""

        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim retval As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            StrProc = " SELECT NVL(PTC_PATIENT,'N') FROM PATIENT WHERE PT_NO='" & Replace(PatientId, "'", "''") & "' "


            cmd.CommandText = StrProc
            retval = cmd.ExecuteScalar()

            Return retval
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists receipts for one patient at one counter on one calendar day, limited to the session
    ''' "hoCode". Each row carries the bill series alias, patient address fields and the user's name
    ''' in initial capitals. Its RPC_SLNO column is the key for the master and detail methods.
    ''' </summary>
    Public Function GetPatientsBills(ByVal CounterCode As String, ByVal Ptno As String, ByVal BillDate As Date, Optional ByVal BillNo As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""

        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim retval As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            StrProc = "   SELECT RECEIPTMAST.RP_NO, "
            StrProc = StrProc & "         RECEIPTMAST.RPD_DATE, "
            StrProc = StrProc & "         RECEIPTMAST.RPC_SLNO, "
            StrProc = StrProc & "         RECEIPTMAST.RPC_CACR, "
            StrProc = StrProc & "         RECEIPTMAST.PT_NO, "
            StrProc = StrProc & "         RECEIPTMAST.DO_CODE, "
            StrProc = StrProc & "         RECEIPTMAST.RPN_NETAMT, "
            StrProc = StrProc & "         NVL(RECEIPTMAST.RPC_CANCEL,'N') RPC_CANCEL, "
            StrProc = StrProc & "         BILLSL.BLC_ALIAS, "
            ' DECODE treats two NULLs as equal. A receipt without PT_NO would take the name and
            ' sa_code stored on the receipt, and otherwise the values from the outer-joined
            ' PATIENT row.
            StrProc = StrProc & "         DECODE (RECEIPTMAST.PT_NO, "
            StrProc = StrProc & "                 NULL, RECEIPTMAST.ptc_name, "
            StrProc = StrProc & "                 PATIENT.PTC_PTNAME) "
            StrProc = StrProc & "            PTC_PTNAME, "
            StrProc = StrProc & "         PATIENT.PTC_LOADD1, "
            StrProc = StrProc & "         PATIENT.PTC_LOADD2, "
            StrProc = StrProc & "         PATIENT.PTC_LOADD3, "
            StrProc = StrProc & "         PATIENT.PTC_LOADD4, "
            StrProc = StrProc & "         PATIENT.PTC_LOPIN, "
            StrProc = StrProc & "         PATIENT.PTC_LOPHONE, "
            StrProc = StrProc & "         DECODE (RECEIPTMAST.PT_NO, NULL, RECEIPTMAST.sa_code, PATIENT.sa_code) "
            StrProc = StrProc & "            sa_code, "
            StrProc = StrProc & "         INITCAP (users.usc_name) usc_name "
            StrProc = StrProc & "    FROM PATIENT, "
            StrProc = StrProc & "         RECEIPTMAST, "
            StrProc = StrProc & "         BILLSL, "
            StrProc = StrProc & "         users "
            StrProc = StrProc & "   WHERE     (BILLSL.BL_CODE = RECEIPTMAST.BL_CODE) "
            StrProc = StrProc & "         AND RECEIPTMAST.PT_NO = PATIENT.PT_NO(+) "
            ' users has no (+), so a receipt whose us_code has no users row is left out. Only rows
            ' with rpc_ent 'B' are kept.
            StrProc = StrProc & "         AND users.us_code = RECEIPTMAST.us_code "
            StrProc = StrProc & "         AND receiptmast.rpc_ent = 'B' "
            StrProc = StrProc & "         AND receiptmast.mh_code = ? "
            ' Adding the value mid-build works because this statement has a single placeholder.
            ' Any new "?" must be added to Parameters in the same order it appears in the text.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            StrProc = StrProc & "         AND receiptmast.cn_code = '" & Replace(CounterCode, "'", "''") & "' "
            ' An empty Ptno becomes '' (NULL in Oracle), which matches no receipt, so the table
            ' comes back empty.
            StrProc = StrProc & "         AND RECEIPTMAST.PT_NO = '" & Replace(Ptno, "'", "''") & "' "
            ' A non-empty BillNo narrows the day's receipts to that RP_NO.
            If BillNo <> "" Then
                StrProc = StrProc & "         AND RECEIPTMAST.RP_NO = '" & Replace(BillNo, "'", "''") & "' "
            End If
            ' BillDate's time part is ignored and the whole day is covered. Invariant culture
            ' keeps "/" a literal slash, so the text fits the to_date mask: day 5 of month 3 gives
            ' '05/03/yyyy 00:00:00' through '05/03/yyyy 23:59:59'. BETWEEN is inclusive at both
            ' ends.
            StrProc = StrProc & "         AND RECEIPTMAST.RPD_DATE between  to_date('" & BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            StrProc = StrProc & "       and to_date('" & BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' Newest receipts come first, and receipts with the same timestamp are ordered by
            ' RP_NO.
            StrProc = StrProc & "ORDER BY RECEIPTMAST.RPD_DATE DESC, RECEIPTMAST.RP_NO ASC "


            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using

            Return dt
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the header of one receipt chosen by RPC_SLNO. It adds patient, doctor and counter
    ''' details and a computed total for lines outside the scheme.
    ''' </summary>
    Public Function GetPatientBillMaster(ByVal RPC_SLNO As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""

        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim retval As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            StrProc = " SELECT  RECEIPTMAST.BL_CODE , "
            StrProc = StrProc & "             receiptmast.rpc_type,  "
            StrProc = StrProc & "          RECEIPTMAST.PT_NO , "
            StrProc = StrProc & "             receiptmast.sa_code, "
            StrProc = StrProc & "          RECEIPTMAST.PTC_NAME , "
            StrProc = StrProc & "          RECEIPTMAST.RPC_CACR , "
            StrProc = StrProc & "          RECEIPTMAST.CU_CODE , "
            StrProc = StrProc & "          RECEIPTMAST.DO_CODE , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_NETAMT , "
            StrProc = StrProc & "          RECEIPTMAST.RPD_DATE , "
            StrProc = StrProc & "          RECEIPTMAST.RP_NO , "
            StrProc = StrProc & "          RECEIPTMAST.RPC_ENT , "
            StrProc = StrProc & "          RECEIPTMAST.CN_CODE , "
            StrProc = StrProc & "          RECEIPTMAST.RPC_SLNO , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_GROAMT , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_DISAMT , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_REFUND , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_COLLECTED , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_ADJPAID , "
            StrProc = StrProc & "            OPCOUNTER.CNC_DESC , "
            StrProc = StrProc & "          RECEIPTMAST.RPN_ADJRECV , "
            StrProc = StrProc & "               RECEIPTMAST.RPN_BALANCE , "
            StrProc = StrProc & "            RECEIPTMAST.RPN_OUTSTAND , "
            StrProc = StrProc & "            RECEIPTMAST.RPC_CANCEL , "
            StrProc = StrProc & "            RECEIPTMAST.US_CODE , "
            StrProc = StrProc & "            RECEIPTMAST.RPC_PATIENT, "
            StrProc = StrProc & "            RECEIPTMAST.rpc_finyear   ,  "
            StrProc = StrProc & "             RECEIPTMAST.rpc_westbill, "
            StrProc = StrProc & "             RECEIPTMAST.RPC_COLLPRINT, "
            StrProc = StrProc & "             RECEIPTMAST.RPC_CASHTYPE, "
            StrProc = StrProc & "             RECEIPTMAST.RPC_NAME, "
            StrProc = StrProc & "             RECEIPTMAST.RPC_ACCNO, "
            StrProc = StrProc & "             RECEIPTMAST.US_CODE, "
            StrProc = StrProc & "             RECEIPTMAST.RPD_CHQDATE,RPC_CARDNO,RPD_EXPDATE,RPC_CARDNAME, "
            StrProc = StrProc & "          RECEIPTMAST.RPC_NO,RECEIPTMAST.VSC_SLNO ,RPN_TOTDEDUCT,RPN_TOTCOPAYMENT,RPN_PTPAYABLE ,RPN_CREDIT, "
            StrProc = StrProc & "             RPN_CASH, RPN_CARD,RPN_CHEQUE,INS_SLNO,NVL(RECEIPTMAST.sc_code,'N') sc_code,RPN_ROUND, "
            ' rpn_noninsred sums RPN_NETAMT over detail lines whose rpc_scheme is null or 'N'. For
            ' lines of 100 (null), 50 ('Y') and 30 ('N') it gives 130. The NVLs make it 0 rather
            ' than NULL when no line qualifies.
            StrProc = StrProc & "          nvl((select nvl(sum(RPN_NETAMT),0) from receiptdetl  "
            StrProc = StrProc & "            where nvl(rpc_scheme,'N')='N' and receiptdetl.rpc_slno = RECEIPTMAST.rpc_slno ),0) rpn_noninsred, "
            StrProc = StrProc & "         RECEIPTMAST.rpc_esibillno,RECEIPTMAST.rpc_esino,RECEIPTMAST.rpd_esiadmopdate,RECEIPTMAST.rpd_esidisdate, "
            StrProc = StrProc & "            RECEIPTMAST.MH_CODE,receiptmast.rpc_machine ,receiptmast.rpc_osuser ,receiptmast.rpc_module,rpn_outcoll, "
            ' currfield is the constant 0 in every row. ptc_mlc falls back to 'N' and ptc_pttype
            ' to 'NO' when null or when no patient row joins.
            StrProc = StrProc & "            nvl(RPC_INHOUSE,'N') RPC_INHOUSE,0 currfield,nvl(ptc_mlc,'N')ptc_mlc,nvl(patient.ptc_pttype,'NO')ptc_pttype, "
            StrProc = StrProc & "                patient.pt_code ,DOCTOR.DOC_NAME "
            StrProc = StrProc & "         FROM RECEIPTMAST ,PATIENT,DOCTOR,OPCOUNTER  "
            StrProc = StrProc & "        WHERE ( RECEIPTMAST.RPC_SLNO = '" & Replace(RPC_SLNO, "'", "''") & "' )  AND "
            ' PATIENT and DOCTOR are outer-joined, so the receipt is kept without them. OPCOUNTER
            ' is inner-joined, so a receipt whose CN_CODE has no counter row returns an empty
            ' table.
            StrProc = StrProc & "                PATIENT.PT_NO(+) = RECEIPTMAST.PT_NO "
            StrProc = StrProc & "    AND RECEIPTMAST.DO_CODE=DOCTOR.DO_CODE(+) "
            StrProc = StrProc & "     AND OPCOUNTER.CN_CODE = RECEIPTMAST.CN_CODE"



            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using

            Return dt
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the line items of one receipt chosen by RPC_SLNO, with product description, doctor
    ''' name and discount authority description.
    ''' </summary>
    Public Function GetPatientBillDetails(ByVal RPC_SLNO As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""

        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim retval As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            ' DISTINCT collapses rows that are identical in every selected column. That includes
            ' copies produced when VW_PRODESCRIPTION holds several rows for one PD_CODE with the
            ' same description, and also genuinely repeated identical lines.
            StrProc = " SELECT distinct RECEIPTDETL.PD_CODE , "
            StrProc = StrProc & "         RECEIPTDETL.DO_CODE ,  "
            StrProc = StrProc & "            receiptdetl.rpn_qty,  "
            StrProc = StrProc & "            receiptdetl.rpn_rate,      "
            StrProc = StrProc & "         RECEIPTDETL.RPN_DISPER ,   "
            StrProc = StrProc & "         RECEIPTDETL.RPN_DISAMT , "
            StrProc = StrProc & "            RECEIPTDETL.DA_CODE,    "
            StrProc = StrProc & "            RECEIPTDETL.RPN_NETAMT ,     "
            StrProc = StrProc & "         RECEIPTDETL.RPN_GROAMT ,  "
            StrProc = StrProc & "           RECEIPTDETL.RP_NO ,           "
            StrProc = StrProc & "             RECEIPTDETL.RPD_DATE ,           "
            StrProc = StrProc & "             RECEIPTDETL.RPC_SLNO ,          "
            StrProc = StrProc & "              RECEIPTDETL.RPC_CNT ,         "
            StrProc = StrProc & "           RECEIPTDETL.RPC_CACR ,       "
            StrProc = StrProc & "             RECEIPTDETL.RPC_CODE ,     "
            StrProc = StrProc & "           RECEIPTDETL.RPN_REFUND , "
            StrProc = StrProc & "         RECEIPTDETL.RPC_CANCEL ,  "
            StrProc = StrProc & "         RECEIPTDETL.US_CODE ,       "
            StrProc = StrProc & "             RECEIPTDETL.BL_CODE ,         "
            StrProc = StrProc & "           RECEIPTDETL.RPC_PATIENT     ,              "
            StrProc = StrProc & "            rpn_actual  ,    RPC_SCHEME, nvl(RPN_COPAYMENT,0)RPN_COPAYMENT ,nvl(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "
            ' billed is 'N' when opc_slno is null; otherwise it holds the opc_slno value itself,
            ' not 'Y'. RPN_COPAYMENT, RPN_COPAYMENTPER and RPN_DEDUCT read 0 when null.
            StrProc = StrProc & "            nvl(opc_slno,'N') billed,RECEIPTDETL.mh_code,VW_PRODESCRIPTION.PDC_DESC,DOCTOR.DOC_NAME,DISCOUNTAUTHORITY.DAC_DESC,NVL(receiptdetl.RPN_DEDUCT,0) RPN_DEDUCT "
            StrProc = StrProc & "        FROM RECEIPTDETL,VW_PRODESCRIPTION,DOCTOR,DISCOUNTAUTHORITY         "
            StrProc = StrProc & "        WHERE ( RECEIPTDETL.RPC_SLNO = '" & Replace(RPC_SLNO, "'", "''") & "' ) "
            ' VW_PRODESCRIPTION is inner-joined, so a line whose PD_CODE is absent from the view
            ' is omitted.
            StrProc = StrProc & "   AND RECEIPTDETL.PD_CODE=VW_PRODESCRIPTION.PD_CODE"
            StrProc = StrProc & "   AND RECEIPTDETL.DO_CODE=DOCTOR.DO_CODE(+)"
            ' A missing DA_CODE is mapped to 'N' before the outer join. The line is kept either
            ' way, and DAC_DESC is null unless some DISCOUNTAUTHORITY row has that code.
            StrProc = StrProc & "   AND NVL(RECEIPTDETL.DA_CODE,'N')  = DISCOUNTAUTHORITY.DA_CODE(+)"

            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using

            Return dt
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one patient's demographic row by PT_NO, with the salutation alias, patient type
    ''' description and scheme description.
    ''' </summary>
    Public Function CA_Patientinfo(ByVal ptno As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""
        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim retval As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            StrProc = " SELECT patient.ptc_ptname, "
            StrProc = StrProc & "       patient.pt_code, "
            StrProc = StrProc & "       patient.cu_code, "
            StrProc = StrProc & "       patient.sa_code, "
            StrProc = StrProc & "       patient.ptc_loadd1, "
            StrProc = StrProc & "       patient.ptc_loadd2, "
            StrProc = StrProc & "       patient.ptc_mobile, "
            StrProc = StrProc & "       patient.ptn_yearage, "
            StrProc = StrProc & "       patient.ptn_monthage, "
            StrProc = StrProc & "       patient.ptn_dayage, "
            StrProc = StrProc & "       patient.ptc_sex, "
            StrProc = StrProc & "       patient.ptc_ladocode, "
            StrProc = StrProc & "       patient.ptn_deposit, "
            StrProc = StrProc & "       patient.ptc_nationality, "
            StrProc = StrProc & "       patient.or_code, "
            StrProc = StrProc & "       patient.PTC_TYPE, "
            ' This expression has no alias, so its column name in the DataTable is whatever the
            ' provider generates from the expression. Callers reading it by name depend on that
            ' name.
            StrProc = StrProc & "       NVL (patient.ptc_mlc, 'N'), "
            StrProc = StrProc & "       patient.SC_CODE, "
            StrProc = StrProc & "       salutation.SAC_ALIAS, "
            StrProc = StrProc & "       pattype.PTC_DESC, "
            StrProc = StrProc & "       SCHEMEMAST.SCC_DESC "
            StrProc = StrProc & "  FROM patient ,salutation,pattype,SCHEMEMAST "
            ' SALUTATION is inner-joined, so a patient whose SA_CODE has no salutation row yields
            ' an empty table. Putting PTC_STATUS(+)='Y' inside the outer join makes an inactive
            ' patient type give a null PTC_DESC instead of dropping the patient.
            StrProc = StrProc & " WHERE SALUTATION.SA_CODE =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE "
            StrProc = StrProc & "  and SCHEMEMAST.SC_CODE(+) =PATIENT.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y' "
            StrProc = StrProc & "   and patient.PT_NO = '" & Replace(ptno, "'", "''") & "'  "

            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using
            conn.Close()
            Return dt

        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the visit serial for a patient on a date within the session "hoCode". It returns 'N'
    ''' when the serial is null and Nothing when no visit row exists. On error it returns "", the
    ''' initial VisitNo. When several rows match, the first row's value is used.
    ''' </summary>
    Public Function CA_GetVisitNo(ByVal ptno As String, ByVal VisitDate As Date) As String
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim VisitNo As String = ""
        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            StrProc = " SELECT NVL (VSC_SLNO, 'N') "
            StrProc = StrProc & "  FROM visitkey "
            ' VSD_DATE is compared for equality with midnight of VisitDate, so a stored value that
            ' carries a time of day does not match.
            StrProc = StrProc & " WHERE VISITKEY.VSD_DATE = TO_DATE ('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  AND "
            ' The only placeholder is VSC_MHCODE. Its value is added after the text is built,
            ' which is fine because binding happens at execution.
            StrProc = StrProc & " VSC_MHCODE=? AND PT_NO= '" & Replace(ptno, "'", "''") & "' "
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

            cmd.CommandText = StrProc
            VisitNo = cmd.ExecuteScalar()
            conn.Close()
            Return VisitNo

        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return VisitNo
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bill series codes and descriptions with BLC_STATUS 'Y' for the session "hoCode",
    ''' ordered by description.
    ''' </summary>
    Public Function GetBillSearial(Optional ByVal Searchval As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        Dim StrProc As String = ""

        Dim DtPermission As New DataTable
        Dim spobject As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Try
            conn.ConnectionString = spobject.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            StrProc = "   SELECT BILLSL.BL_CODE, BILLSL.BLC_DESC "
            StrProc = StrProc & "    FROM BILLSL "
            StrProc = StrProc & "   WHERE BILLSL.MH_CODE = ? AND (BILLSL.BLC_STATUS = 'Y') "
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ' This is a prefix match: "op" becomes LIKE 'OP%', unlike GetDiscAuthorityList, which
            ' matches anywhere in the text. It is case-sensitive against the upper-cased term.
            If (Searchval <> "") Then
                StrProc = StrProc & "   AND (BILLSL.BLC_DESC LIKE '" & Searchval.ToUpper().Replace("'", "''") & "%')"
            End If
            StrProc = StrProc & "ORDER BY BILLSL.BLC_DESC ASC "

            cmd.CommandText = StrProc
            Using objDr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(objDr)
            End Using

            Return dt
        Catch ex As Exception
            spobject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
