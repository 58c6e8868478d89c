' Reads GRN, purchase and payment-status rows from an Oracle database over OleDb, and writes
' payment marks back to purchase records. Each public method opens its own connection using
' AppSettings' connection string, builds SQL text piece by piece, and adds positional "?"
' parameters in the same order as their placeholders appear in the text. It then loads the reader
' into a DataTable. On any exception a method logs the method name, the message and the request
' URL through AppSettings.SaveTextToFile and returns Nothing, or False for the save. No state is
' kept between calls, and only SaveGrnPayment writes, inside a single transaction.
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Stateless query helper: every method creates and disposes its own connection and command, so
''' instances can be created freely per call.
''' </summary>
Public Class GRNSearchDAL
    ''' <summary>
    ''' Returns GRN lines for one store within a GRD_DATE range, optionally narrowed to one GR_NO,
    ''' with supplier name and item description attached. An inner UNION combines two disjoint sets:
    ''' GRNs not yet closed, whose purchase columns come back blank, and closed GRNs joined to the
    ''' purchase lines that reference them. OleDb binds "?" by position, so parameters are added in
    ''' text order: with a blank grncode there are two (stCode, stCode); with a grncode there are
    ''' four (grncode, stCode, grncode, stCode).
    ''' </summary>
    Public Function GRNwiseSearch(stCode As String, Fdate As Date, Tdate As Date, Optional grncode As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OAdapter As Data.OleDb.OleDbDataAdapter
        Dim _OConnection As New Data.OleDb.OleDbConnection
        Dim _OCommand As New Data.OleDb.OleDbCommand
        Dim _DtTemptable = New DataTable
        Dim _DtNewItemPoItem = New DataTable
        Dim _DtNewItemGrnItem = New DataTable
        Dim _Sql As String = ""
        Dim _ClsFun As New ClassDbFunctions
        Try


            _OConnection.ConnectionString = _AppSettings.GetConnectionString
            _OConnection.Open()
            _OCommand.Connection = _OConnection


            '*****CODE TO BRING GRN DETAILS 
            _Sql = ""
            _Sql &= "SELECT TEMPGRNDATA.GR_NO, "
            ' The outer query formats GRD_DATE as DD/MM/YYYY text. It also exposes GRD_DELDATE
            ' under the name PUD_BILLDATE, so callers read the delivery date from that column.
            _Sql &= "  TO_CHAR(TEMPGRNDATA.GRD_DATE,'DD/MM/YYYY')GRD_DATE, "
            _Sql &= "  TEMPGRNDATA.SU_CODE, "
            _Sql &= "  TEMPGRNDATA.GRC_DELNO, "
            _Sql &= "  TEMPGRNDATA.PUD_DATE, "
            _Sql &= "  TEMPGRNDATA.PU_NO,"
            _Sql &= "  TEMPGRNDATA.PUC_BILLNO,  "
            _Sql &= "  TO_CHAR(TEMPGRNDATA.GRD_DELDATE ,'DD/MM/YYYY')PUD_BILLDATE, "
            _Sql &= "  supplier.SUC_NAME, "
            _Sql &= "  meddesc.itc_desc, "
            _Sql &= "  TEMPGRNDATA.GRC_SLNO, "
            _Sql &= " TEMPGRNDATA.IT_CODE "
            _Sql &= " FROM supplier, "
            _Sql &= "  meddesc, "
            _Sql &= "  (SELECT grnmast.GR_NO, "
            _Sql &= "    grnmast.GRD_DATE, "
            _Sql &= "    grnmast.SU_CODE, "
            _Sql &= "    grnmast.GRC_DELNO, "
            _Sql &= "    grndetl.IT_CODE, "
            ' Empty literals keep this branch's column list aligned with the second branch, which
            ' fills PUD_DATE and PU_NO from PURMAST; Oracle treats '' as NULL.
            _Sql &= "    '' PUD_DATE, "
            _Sql &= "    '' PU_NO, "
            _Sql &= "    grnmast.GRC_DELNO PUC_BILLNO, "
            _Sql &= "   grnmast.GRD_DELDATE,  "
            _Sql &= "  grndetl.GRC_SLNO "
            _Sql &= "  FROM grnmast, "
            _Sql &= "    grndetl "
            _Sql &= "  WHERE grnmast.GRC_SLNO = grndetl.GRC_SLNO "
            ' Both dates are embedded as literal text, not parameters, so they do not count toward
            ' the positional parameter order. Only the date part is passed to TO_DATE.
            _Sql &= "  AND grnmast.GRD_DATE BETWEEN TO_DATE('" & _ClsFun.GetDateString(Fdate, "dd/MM/yyyy") & "','DD/MM/YYYY') AND TO_DATE('" & _ClsFun.GetDateString(Tdate, "dd/MM/yyyy") & "','DD/MM/YYYY') "
            ' NVL counts a NULL closed flag as 'N', so this branch holds open GRNs; the second
            ' branch requires 'Y', so no GRN line falls in both.
            _Sql &= "  AND NVL(GRNMAST.GRC_CLOSED,'N')='N' "
            _Sql &= "  AND NVL(grnmast.grc_cancel,'N')='N' "
            ' Len(Trim(...)) is 0 for Nothing, "" and all-space strings, so any of these skips the
            ' GR_NO filter and its parameter.
            If Len(Trim(grncode)) > 0 Then
                _Sql &= "  AND grnmast.GR_NO              =? "
                _OCommand.Parameters.AddWithValue("?", grncode)
            End If
            _Sql &= "  AND grndetl.ST_CODE  = ? "
            ' A Nothing store code is sent as an empty string rather than a null reference.
            _OCommand.Parameters.AddWithValue("?", If(stCode, ""))

            ' UNION also removes exact duplicate rows within each branch. That matters in the
            ' second branch, where a GRN line matched by several purchase lines with identical
            ' selected columns collapses to one row.
            _Sql &= "  UNION "
            _Sql &= "  SELECT grnmast.GR_NO, "
            _Sql &= "    grnmast.GRD_DATE, "
            _Sql &= "    grnmast.SU_CODE, "
            _Sql &= "    grnmast.GRC_DELNO, "
            _Sql &= "    grndetl.IT_CODE, "
            _Sql &= "    TO_CHAR(PURMAST.PUD_DATE,'DD/MM/YYYY')PUD_DATE, "
            _Sql &= "    PURMAST.PU_NO, "
            _Sql &= "    grnmast.GRC_DELNO PUC_BILLNO, "
            _Sql &= "    grnmast.GRD_DELDATE, "
            _Sql &= "   grndetl.GRC_SLNO "
            _Sql &= "  FROM grnmast, "
            _Sql &= "    grndetl, "
            _Sql &= "    Purmast, "
            _Sql &= "    purdetl "
            _Sql &= "  WHERE grnmast.GRC_SLNO = grndetl.GRC_SLNO "
            _Sql &= "  AND grnmast.GRD_DATE BETWEEN TO_DATE('" & _ClsFun.GetDateString(Fdate, "dd/MM/yyyy") & "', 'DD/MM/YYYY') AND TO_DATE('" & _ClsFun.GetDateString(Tdate, "dd/MM/yyyy") & "','DD/MM/YYYY') "
            _Sql &= "  AND PURMAST.PUC_SLNO           =purdetl.PUC_SLNO "
            ' A purchase line belongs to a GRN when its PDC_TYPE is 'G' and its PDC_DOCNO holds
            ' the GRN's GRC_SLNO. Item code and ITC_SLNO then pair each purchase line with its GRN
            ' line.
            _Sql &= "  AND PURDETL.PDC_DOCNO          =grnmast.GRC_SLNO "
            _Sql &= "  AND purdetl.PDC_TYPE           = 'G' "
            _Sql &= "  AND purdetl.IT_CODE            = grndetl.IT_CODE "
            _Sql &= "  AND purdetl.ITC_SLNO           = grndetl.ITC_SLNO "
            _Sql &= "  AND NVL(grnmast.grc_cancel,'N')='N' "
            ' Same optional filter as the first branch, with its own parameter. Its placeholder
            ' sits after the first branch's store placeholder, which is why the parameters
            ' interleave.
            If Len(Trim(grncode)) > 0 Then
                _Sql &= "  AND grnmast.GR_NO              =? "
                _OCommand.Parameters.AddWithValue("?", grncode)
            End If
            _Sql &= "  AND NVL(GRNMAST.GRC_CLOSED,'N')='Y' "
            _Sql &= "  AND grndetl.ST_CODE  = ? "
            _OCommand.Parameters.AddWithValue("?", If(stCode, ""))

            _Sql &= "  ) tempgrndata "
            ' Plain inner joins to supplier and meddesc drop any GRN line whose supplier or item
            ' code has no match there.
            _Sql &= "WHERE TEMPGRNDATA.SU_CODE=supplier.su_code "
            _Sql &= "AND TEMPGRNDATA.IT_CODE  =meddesc.IT_CODE "
            ' TEMPGRNDATA.GRD_DATE names the inner date column, not the outer DD/MM/YYYY text
            ' alias, so rows sort by real date: newest first, then by GR_NO.
            _Sql &= "ORDER BY TEMPGRNDATA.GRD_DATE DESC, "
            _Sql &= "  TEMPGRNDATA.GR_NO "
            _OCommand.CommandText = _Sql
            ' The reader sits in a Using block so it is closed before the connection;
            ' DataTable.Load takes its column names and types from the reader.
            Using objOR As Data.OleDb.OleDbDataReader = _OCommand.ExecuteReader
                _DtTemptable.Load(objOR)
            End Using
            _OConnection.Close()


            ' An empty table means no matches; Nothing is returned only from the Catch block, so
            ' callers must check for both.
            Return _DtTemptable
        Catch ex As Exception
            ' The log text includes the declaring type, method name, exception message and raw URL
            ' of the current web request.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OCommand.Dispose()
            _OConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every PURDETL line for one purchase serial and item code, ordered by line type,
    ''' document date, document number and item. Parameters go in placeholder order: PUC_SLNO, then
    ''' IT_CODE, each sent as "" when Nothing.
    ''' </summary>
    Public Function GRNwiseSearch2(PUC_SLNO As String, IT_CODE As String) As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OAdapter As Data.OleDb.OleDbDataAdapter
        Dim _OConnection As New Data.OleDb.OleDbConnection
        Dim _OCommand As New Data.OleDb.OleDbCommand
        Dim _DtTemptable = New DataTable
        Dim _Sql As String = ""
        Try


            _OConnection.ConnectionString = _AppSettings.GetConnectionString
            _OConnection.Open()
            _OCommand.Connection = _OConnection

            _Sql = "    SELECT  PURDETL.ITC_BATCHNO ,  "
            _Sql &= "        PURDETL.ITD_EXPDATE ,    "
            _Sql &= "        PURDETL.ITC_PURTYPE ,      "
            _Sql &= "        PURDETL.PDN_QTY ,            "
            _Sql &= "        PURDETL.ITC_FRETYPE ,         "
            _Sql &= "        PURDETL.PDN_FREE ,        "
            ' PDN_RATE is pdn_stval with NULL turned into 0. The raw pdn_stval is also selected
            ' further down, so callers can tell the two apart.
            _Sql &= "    NVL(PURDETL.pdn_stval,0) PDN_RATE,"
            _Sql &= "        PURDETL.PDN_TAXAMT ,    "
            _Sql &= "        PURDETL.ITC_MRPTYPE ,    "
            _Sql &= "        PURDETL.ITN_MRP ,        "
            _Sql &= "        PURDETL.TX_CODE ,           "
            _Sql &= "        PURDETL.PU_NO ,        "
            _Sql &= "        PURDETL.ITN_STRIP ,   "
            _Sql &= "        PURDETL.IT_CODE ,  "
            _Sql &= "        PURDETL.ITN_PACK ,   "
            _Sql &= "        PURDETL.PDC_DOCNO ,    "
            _Sql &= "        PURDETL.PDD_DOCDT ,      "
            _Sql &= "        PURDETL.PDN_TAXPER ,     "
            _Sql &= "        PURDETL.PDC_CANCEL ,       "
            _Sql &= "        PURDETL.PUD_DATE ,        "
            _Sql &= "        PURDETL.PDC_TYPE ,         "
            _Sql &= "        PURDETL.PUC_SLNO ,        "
            _Sql &= "        PURDETL.ITC_SLNO ,          "
            _Sql &= "        PURDETL.ITC_FLAG ,          "
            _Sql &= "        PURDETL.ITC_TMP ,        "
            _Sql &= "        PURDETL.MCC_BATCHRQD ,      "
            _Sql &= "        PURDETL.SU_CODE  , "
            _Sql &= "        purdetl.pdc_doctype   , "
            _Sql &= "        purdetl.pdc_docslno, "
            ' grnqty and grnfree are constant zero columns, so every returned row carries both
            ' fields with value 0.
            _Sql &= "        purdetl.pdn_stval, 0 grnqty, 0 grnfree,  "
            _Sql &= "        purdetl.pdn_order "
            _Sql &= " FROM PURDETL     "



            _Sql &= "WHERE ( PURDETL.PUC_SLNO = ? )  AND "
            _OCommand.Parameters.AddWithValue("?", If(PUC_SLNO, ""))
            _Sql &= "        ( PURDETL.IT_CODE = ?) "
            _OCommand.Parameters.AddWithValue("?", If(IT_CODE, ""))
            _Sql &= "ORDER BY PURDETL.PDC_TYPE          ASC, "
            _Sql &= "        PURDETL.PDD_DOCDT          ASC, "
            _Sql &= "        PURDETL.PDC_DOCNO          ASC, "
            _Sql &= "        PURDETL.IT_CODE          ASC "

            _OCommand.CommandText = _Sql
            Using objOR As Data.OleDb.OleDbDataReader = _OCommand.ExecuteReader

                _DtTemptable.Load(objOR)
            End Using
            _OConnection.Close()


            Return _DtTemptable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OCommand.Dispose()
            _OConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists purchase records whose paid status is 'N' or 'P' (NULL counts as 'N'), with PUD_DATE
    ''' inside whole days from Fdate to Tdate. Store name, supplier name and a net amount are
    ''' attached, and GR_NO, supplier and store filters are optional. Each filter adds its
    ''' placeholder and parameter together, so order stays aligned whatever subset is given.
    ''' </summary>
    Public Function GRNPaymentList(Fdate As Date, Tdate As Date, grncode As String, Optional sucode As String = "", Optional stcode As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OAdapter As Data.OleDb.OleDbDataAdapter
        Dim _OConnection As New Data.OleDb.OleDbConnection
        Dim _OCommand As New Data.OleDb.OleDbCommand
        Dim _DtTemptable = New DataTable
        Dim _DtNewItemPoItem = New DataTable
        Dim _DtGRNList As New DataTable
        Dim _Sql As String = ""
        Try


            _OConnection.ConnectionString = _AppSettings.GetConnectionString
            _OConnection.Open()
            _OCommand.Connection = _OConnection

            _Sql = "SELECT * FROM ( "

            _Sql &= "SELECT PURMAST.PUC_SLNO, "
            ' Scalar subquery per row: it yields the store description in initial caps, or NULL
            ' when no store row matches.
            _Sql &= "   (select initcap(stc_desc) from store where st_code=PURMAST.st_code)stname,"
            _Sql &= "  PURMAST.PU_NO, "
            _Sql &= "  PURMAST.PUD_DATE, "
            _Sql &= "  PURMAST.PUC_BILLNO, "
            _Sql &= "  PURMAST.PUD_BILLDATE, "
            ' Net amount = amount + tax + cess + other - cash discount, with each NULL taken as 0.
            ' For example, 1000 + 50 + NULL + 20 - 30 gives 1040.
            _Sql &= "  (nvl(PURMAST.PUN_AMOUNT,0)+nvl(PURMAST.PUN_TAX,0)+nvl(purmast.PUN_CESS,0)+nvl(PURMAST.PUN_OTHRAMT,0)-nvl(PURMAST.pun_cashdiscount,0))PUN_AMOUNT, "
            _Sql &= "  INITCAP(SUPPLIER.SUC_NAME) SUC_NAME, "
            _Sql &= "  PURMAST.SU_CODE,NVL(PUC_PAIDSTATUS,'N') PUC_PAIDSTATUS,INITCAP(NVL(PUC_PAIDREMARKS,'')) PUC_PAIDREMARKS "
            _Sql &= "FROM PURMAST, "
            _Sql &= "  SUPPLIER "
            _Sql &= "WHERE PURMAST.SU_CODE=SUPPLIER.SU_CODE "
            _Sql &= "AND NVL(PURMAST.PUC_PAIDSTATUS,'N')  IN ('N','P') "
            ' InvariantCulture makes "/" in the .NET format string a literal slash. The 00:00:00
            ' and 23:59:59 bounds then cover every time of day on both end dates.
            _Sql &= "AND PURMAST.PUD_DATE >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            _Sql &= "AND PURMAST.PUD_DATE <= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' In Visual Basic a Nothing string compares equal to "", so Nothing and "" both skip
            ' this filter.
            If grncode <> "" Then
                _Sql &= " AND PURMAST.PU_NO=?"
                _OCommand.Parameters.AddWithValue("?", grncode)
            End If
            If sucode <> "" Then
                _Sql &= " AND PURMAST.SU_CODE=?"
                _OCommand.Parameters.AddWithValue("?", sucode)
            End If
            If stcode <> "" Then
                _Sql &= " AND PURMAST.ST_CODE=?"
                _OCommand.Parameters.AddWithValue("?", stcode)
            End If
            ' Oracle applies the outer ROWNUM after this inner sort. With a GR_NO filter the
            ' single kept row is the one with the latest PUD_DATE, and on a tie the highest PU_NO.
            _Sql &= " ORDER BY PUD_DATE DESC,PURMAST.PU_NO DESC "
            _Sql &= ") "
            ' The result is cut to one row only when a GR_NO is given; otherwise every matching
            ' row is returned in sorted order.
            If grncode <> "" Then
                _Sql &= " WHERE ROWNUM=1 "
            End If
            _OCommand.CommandText = _Sql
            Using objOR As Data.OleDb.OleDbDataReader = _OCommand.ExecuteReader

                _DtGRNList.Load(objOR)
            End Using
            _OConnection.Close()


            Return _DtGRNList
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OCommand.Dispose()
            _OConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists purchase records marked 'P' or 'F' whose PUC_PAIDMARKDATE falls within whole days from
    ''' Fdate to Tdate. It adds the name of the user who marked them and a text status through
    ''' DECODE. Optional filters and parameter ordering work as in GRNPaymentList.
    ''' </summary>
    Public Function GRNPaidList(Fdate As Date, Tdate As Date, grncode As String, Optional sucode As String = "", Optional stcode As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OAdapter As Data.OleDb.OleDbDataAdapter
        Dim _OConnection As New Data.OleDb.OleDbConnection
        Dim _OCommand As New Data.OleDb.OleDbCommand
        Dim _DtTemptable = New DataTable
        Dim _DtNewItemPoItem = New DataTable
        Dim _DtGRNList As New DataTable
        Dim _Sql As String = ""
        Try


            _OConnection.ConnectionString = _AppSettings.GetConnectionString
            _OConnection.Open()
            _OCommand.Connection = _OConnection

            _Sql = "SELECT * FROM ( "

            _Sql &= " SELECT PURMAST.PUC_SLNO, "
            _Sql &= "   (select initcap(stc_desc) from store where st_code=PURMAST.st_code)stname,"
            _Sql &= "  PURMAST.PU_NO, "
            _Sql &= "  PURMAST.PUD_DATE, "
            _Sql &= "  PURMAST.PUC_BILLNO, "
            _Sql &= "  PURMAST.PUD_BILLDATE, "
            _Sql &= "  (nvl(PURMAST.PUN_AMOUNT,0)+nvl(PURMAST.PUN_TAX,0)+nvl(purmast.PUN_CESS,0)+nvl(PURMAST.PUN_OTHRAMT,0)-nvl(PURMAST.pun_cashdiscount,0))PUN_AMOUNT, "
            _Sql &= "  INITCAP(SUPPLIER.SUC_NAME) SUC_NAME,PUC_PAIDMARKDATE,USERS.USC_NAME, "
            ' DECODE maps 'N', 'P' and 'F' to readable text; any other stored value yields NULL.
            _Sql &= "  PURMAST.SU_CODE,DECODE(NVL(PUC_PAIDSTATUS,'N'),'N','Not Paid','P','Partially Paid','F','Fully Paid') PAIDSTATUS,INITCAP(NVL(PUC_PAIDREMARKS,'')) PUC_PAIDREMARKS "
            _Sql &= "FROM PURMAST, "
            _Sql &= "  SUPPLIER,USERS "
            _Sql &= "WHERE PURMAST.SU_CODE=SUPPLIER.SU_CODE "
            ' Inner join on the marking user drops records whose PUC_PAIDMARKUSER has no USERS
            ' row.
            _Sql &= "AND PURMAST.PUC_PAIDMARKUSER=USERS.US_CODE "
            ' There is no NVL here, so rows with a NULL status are excluded by the IN test.
            _Sql &= "AND PURMAST.PUC_PAIDSTATUS  IN ('P','F') "
            _Sql &= "AND PURMAST.PUC_PAIDMARKDATE >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            _Sql &= "AND PURMAST.PUC_PAIDMARKDATE <= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            If grncode <> "" Then
                _Sql &= " AND PURMAST.PU_NO=?"
                _OCommand.Parameters.AddWithValue("?", grncode)
            End If
            If sucode <> "" Then
                _Sql &= " AND PURMAST.SU_CODE=?"
                _OCommand.Parameters.AddWithValue("?", sucode)
            End If
            If stcode <> "" Then
                _Sql &= " AND PURMAST.ST_CODE=?"
                _OCommand.Parameters.AddWithValue("?", stcode)
            End If
            ' The mark date sorts ascending, so with a GR_NO filter ROWNUM=1 keeps the
            ' earliest-marked record, unlike the newest-first choice in GRNPaymentList.
            _Sql &= " ORDER BY PUC_PAIDMARKDATE,PUD_DATE DESC "
            _Sql &= ") "
            If grncode <> "" Then
                _Sql &= " WHERE ROWNUM=1 "
            End If
            _OCommand.CommandText = _Sql
            Using objOR As Data.OleDb.OleDbDataReader = _OCommand.ExecuteReader
                _DtGRNList.Load(objOR)
            End Using
            _OConnection.Close()


            Return _DtGRNList
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OCommand.Dispose()
            _OConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes paid user, status and remarks to each listed purchase record in one transaction. It
    ''' returns True only after every update succeeds and the commit completes. Any failure rolls
    ''' back all updates made so far and returns False. An empty itemlist commits nothing and still
    ''' returns True; a Nothing itemlist throws in For Each and so returns False.
    ''' </summary>
    Public Function SaveGrnPayment(grnpayment As GRNPaymentDto) As Boolean
        Dim _OCommand As New Data.OleDb.OleDbCommand
        Dim _OConnection As New Data.OleDb.OleDbConnection
        Dim _Otransaction As Data.OleDb.OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim _SettingsDAL As New SettingsDAL
        Dim Sql As String = ""
        Dim _Dt As New Data.DataTable
        Try

            _OConnection.ConnectionString = _AppSettings.GetConnectionString
            _OConnection.Open()

            _OCommand.Connection = _OConnection
            ' The transaction must be assigned to the command, because OleDb rejects commands on a
            ' connection with a pending transaction unless they are enlisted.
            _Otransaction = _OConnection.BeginTransaction
            _OCommand.Transaction = _Otransaction

            For Each itm As GRNPaymentDetailsDto In grnpayment.itemlist
                ' One command is reused for every item, so old parameters must be cleared.
                ' Otherwise the second update would carry eight positional values for four
                ' placeholders.
                _OCommand.Parameters.Clear()
                Sql = "UPDATE PURMAST   "
                Sql &= "SET PUC_PAIDMARKUSER =?, "
                _OCommand.Parameters.AddWithValue("?", If(itm.Paidmarkuser, ""))
                Sql &= "  PUC_PAIDSTATUS   =?,  "
                _OCommand.Parameters.AddWithValue("?", If(itm.PaidStatus, ""))
                ' sysdate is the database server's clock, so the mark date does not depend on the
                ' web server's time.
                Sql &= "  PUC_PAIDMARKDATE  =sysdate, "
                Sql &= "  PUC_PAIDREMARKS   =?  "
                _OCommand.Parameters.AddWithValue("?", If(itm.Remarks, ""))
                ' An update whose PUC_SLNO matches no row changes nothing and raises no error, so
                ' such items pass silently.
                Sql &= "  WHERE PUC_SLNO   =? "
                _OCommand.Parameters.AddWithValue("?", If(itm.PucSlno, ""))
                _OCommand.CommandText = Sql
                _OCommand.ExecuteNonQuery()
            Next
            _Otransaction.Commit()
            _OConnection.Close()

            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' _Otransaction is still Nothing if the failure happened before BeginTransaction, for
            ' example while opening the connection. In that case there is nothing to roll back.
            If _Otransaction IsNot Nothing Then
                If _Otransaction IsNot Nothing Then _Otransaction.Rollback()
            End If
            Return False
        Finally
            _OCommand.Dispose()
            _OConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns grndetl lines for one GRN serial and item code whose GRC_CANCEL is exactly 'N'.
    ''' Parameters go in placeholder order: serial, then item, each sent as "" when Nothing.
    ''' </summary>
    Public Function GetTemGrnDetails(grcSlno As String, itCode As String) As DataTable
        Dim _OCommand As New Data.OleDb.OleDbCommand
        Dim _OConnection As New Data.OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim _tempdata As New DataTable
        Dim Sql As String = ""
        Try

            _OConnection.ConnectionString = _AppSettings.GetConnectionString
            _OConnection.Open()
            _OCommand.Connection = _OConnection

            Sql = ""
            Sql &= " "
            Sql &= "SELECT ITC_BATCHNO, "
            Sql &= "  MCC_BATCHRQD, "
            ' The expiry date comes back as DD/MM/YYYY text, so callers receive a string column,
            ' not a date.
            Sql &= "  TO_CHAR(ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
            Sql &= "  GRN_QTY, "
            Sql &= "  ITC_PURTYPE, "
            Sql &= "  GRN_FREE, "
            Sql &= "  ITC_FRETYPE, "
            Sql &= "  GRN_RATE, "
            Sql &= "  GRN_TAXAMT, "
            Sql &= "  ITN_MRP, "
            Sql &= "  ITC_MRPTYPE, "
            Sql &= "  GRN_DISAMT "
            Sql &= " FROM grndetl "
            Sql &= " WHERE grc_slno=?"
            _OCommand.Parameters.AddWithValue("?", If(grcSlno, ""))
            Sql &= " AND IT_CODE=? "
            _OCommand.Parameters.AddWithValue("?", If(itCode, ""))
            ' This is a literal comparison without NVL, so lines with a NULL cancel flag are left
            ' out, unlike the NVL checks in GRNwiseSearch.
            Sql &= " AND GRC_CANCEL='N' "
            _OCommand.CommandText = Sql

            Using objOR As Data.OleDb.OleDbDataReader = _OCommand.ExecuteReader
                _tempdata.Load(objOR)
            End Using

            _OConnection.Close()

            ' The returned table may hold several lines for the same serial and item, one per
            ' matching grndetl row.
            Return _tempdata

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OCommand.Dispose()
            _OConnection.Dispose()
        End Try
    End Function
End Class
