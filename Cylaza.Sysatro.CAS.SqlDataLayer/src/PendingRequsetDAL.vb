' Reads and cancels pending store requisitions through OleDb, building the SQL as strings with
' single quotes doubled for each value placed inline. PendingRequestFetch lists requisitions to
' one store that still have an outstanding balance, and GetRequistionItemRemarks returns the item
' lines of one requisition. canceldata cancels a batch of requisitions inside a single transaction
' and writes an APPLOG row when it trims partly supplied lines. Each method opens and disposes its
' own connection from AppSettings. On any exception each method logs through SaveTextToFile,
' including HttpContext.Current.Request.RawUrl, and returns Nothing, so callers must check for
' Nothing and need a live web request.
Imports System.Data.OleDb
Imports System.Web.HttpContext

Public Class PendingRequsetDAL

    ''' <summary>
    ''' Set from GetClinicalUser at the start of PendingRequestFetch and canceldata, and kept on the
    ''' instance between calls.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Returns one row per requisition, with columns OU_CODE, SRD_DATE, SR_NO, SRC_SLNO, STC_DESC,
    ''' OUC_DESC, SRC_REQUEST, ch, Secdate, SRD_PRIORITY, remark, SRC_CANCEL, SRC_DESTMHCODE,
    ''' MHC_DESC, Approved and Typ, newest first. Typ is 'O' for the outlet branch and 'S' for the
    ''' store-to-store branch. Returns Nothing on failure.
    ''' </summary>
    Public Function PendingRequestFetch(ByVal stcode As String, ByVal DateFrm As Date, ByVal DateTo As Date, _
                               Optional ByVal _Filter As String = "", Optional ByVal _ItCode As String = "", Optional ByVal _OuCode As String = "") As DataTable
        Dim oApp As New AppSettings
        Dim rootCMD As OleDbCommand
        Dim myConn As New OleDbConnection
        rootCMD = New OleDbCommand
        Dim oDt As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = oApp.GetClinicalUser()
            myConn.ConnectionString = oApp.GetConnectionString()
            myConn.Open()
            rootCMD.Connection = myConn
            ' The outer SELECT * wrapper lets the single ORDER BY appended at the end sort the
            ' combined UNION result.
            strSql = " SELECT * FROM ( SELECT DISTINCT    STRMEDMAST.OU_CODE,STRMEDMAST.SRD_DATE, "
            strSql = strSql & "         STRMEDMAST.SR_NO,STRMEDMAST.SRC_SLNO,initcap(STORE.STC_DESC)STC_DESC, "
            strSql = strSql & "        initcap( OUTLET.OUC_DESC)OUC_DESC, initcap(STRMEDMAST.SRC_REQUEST)SRC_REQUEST, '' ch, "
            ' Secdate is the latest IAD_DATE among this requisition's intentauth rows of type 'G'
            ' whose status is 'N' or null, and is null when there are none.
            strSql = strSql & "         (SELECT MAX (intentauth.IAD_DATE) FROM intentauth  WHERE  intentauth.SRC_SLNO = STRMEDMAST.SRC_SLNO "
            strSql = strSql & "                 AND intentauth.IAC_TYPE = 'G' AND NVL (intentauth.IAC_STATUS, 'N') = 'N') Secdate, "
            strSql = strSql & "         NVL (SRD_PRIORITY, 'L') SRD_PRIORITY, "
            ' remark is '*' when at least one detail line of the requisition has a non-null
            ' srn_remark, otherwise a single space.
            strSql = strSql & "         (SELECT DECODE (NVL (COUNT (*), 0), 0, ' ', '*')   FROM strmeddetl "
            strSql = strSql & "           WHERE strmeddetl.SRC_SLNO = STRMEDMAST.SRC_SLNO AND srn_remark IS NOT NULL)  remark, "
            strSql = strSql & "         NVL (STRMEDMAST.SRC_CANCEL, 'N') SRC_CANCEL,NVL (STRMEDMAST.SRC_MHCODE, '') SRC_DESTMHCODE,"
            strSql = strSql & "  initcap(  NVL (MULTIHOSPITAL.MHC_DESC, '')) MHC_DESC ,"
            ' Approved is 'FS' when both SRD_DEPAUTH and SRD_GENAUTH are 'Y', 'NS' when only
            ' SRD_DEPAUTH is 'Y', and 'PS' when SRD_DEPAUTH is not 'Y', whatever SRD_GENAUTH
            ' holds.
            strSql = strSql & "  DECODE(nvl(STRMEDMAST.SRD_DEPAUTH,'N'),'Y',DECODE(nvl(STRMEDMAST.SRD_GENAUTH,'N'),'Y','FS','NS'),'PS') Approved ,  'O' Typ   "
            strSql = strSql & "    FROM STRMEDMAST,OUTLET,OUTLETSTOREAPPROVAL, strmeddetl,STORE,MULTIHOSPITAL "
            ' The (+) outer joins keep every outlet even when it has no OUTLETSTOREAPPROVAL row
            ' for this store. In that case OUC_APPROVAL is null and is treated as 'N' below.
            strSql = strSql & "   WHERE     OUTLET.OU_CODE = OUTLETSTOREAPPROVAL.OU_CODE(+) and MULTIHOSPITAL.MH_CODE  = STRMEDMAST.SRC_MHCODE "
            strSql = strSql & "         AND OUTLETSTOREAPPROVAL.ST_CODE(+) = '" & Replace(stcode, "'", "''") & "' "
            strSql = strSql & "         AND OUTLET.OU_CODE = STRMEDMAST.OU_CODE "
            strSql = strSql & "         AND STRMEDMAST.SRC_reqto = 'S' "
            strSql = strSql & "         AND STRMEDMAST.ST_CODE = '" & Replace(stcode, "'", "''") & "' "
            ' When SRC_DESTMHCODE is null, the source hospital code stands in. The result must
            ' equal the HoCode held in the current web session.
            strSql = strSql & "         AND NVL(STRMEDMAST.SRC_DESTMHCODE, STRMEDMAST.SRC_MHCODE) ='" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            strSql = strSql & "         AND strmedmast.SRC_SLNO = strmeddetl.src_slno "
            strSql = strSql & "         AND STORE.ST_CODE = STRMEDMAST.ST_CODE(+) "
            ' Keeps only lines with an open balance. For example, qty 10, supplied 4 and cancelled
            ' 0 leaves 6 and is kept, while qty 10, supplied 4 and cancelled 6 leaves 0 and is
            ' dropped.
            strSql = strSql & "         AND (NVL (strmeddetl.SRN_QTY, 0) - (NVL (strmeddetl.srn_supqty, 0)+ NVL (strmeddetl.SRN_CANQTY, 0))) > 0 "
            ' The outlet's approval mode decides which line authorisations are needed. 'D' needs
            ' department authorisation, 'G' needs general authorisation, 'N' or a missing row
            ' needs none, and 'B' needs department here plus general on the next condition. Any
            ' other mode makes DECODE return null, so the row is excluded.
            strSql = strSql & "         AND DECODE (NVL (OUTLETSTOREAPPROVAL.OUC_APPROVAL, 'N'),'D', strmeddetl.SRD_DEPAUTH, "
            strSql = strSql & "                     'G', strmeddetl.SRD_GENAUTH,'N', 'Y', 'B', strmeddetl.SRD_DEPAUTH) = 'Y' "
            strSql = strSql & "         AND DECODE (NVL (OUTLETSTOREAPPROVAL.OUC_APPROVAL, 'N'),'B', strmeddetl.SRD_GENAUTH, 'Y') = 'Y' "

            If _ItCode <> "" Then
                strSql = strSql & "         AND  strmeddetl.it_code='" & Replace(_ItCode, "'", "''") & "' "
            End If
            If _OuCode <> "" Then
                strSql = strSql & "         AND  STRMEDMAST.OU_CODE='" & Replace(_OuCode, "'", "''") & "' "
            End If

            ' Comparing a Date with Nothing tests it against Date.MinValue. If either bound is
            ' left at its default, no date filter is applied. Otherwise both ends are inclusive
            ' whole days, from 00:00:00 on DateFrm to 23:59:59 on DateTo.
            If DateFrm <> Nothing And DateTo <> Nothing Then
                strSql = strSql & "         AND  STRMEDMAST.SRD_DATE >= TO_DATE ('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')"
                strSql = strSql & "         AND  STRMEDMAST.SRD_DATE <= TO_DATE ('" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' _Filter is appended verbatim to both halves of the UNION. It must therefore begin
            ' with AND and use only columns present in both halves, because the second half has no
            ' OUTLET or OUTLETSTOREAPPROVAL tables.
            If _Filter.Trim.Length > 0 Then
                strSql = strSql & _Filter
            End If
            ' UNION matches columns by position and removes duplicate rows. Any column added to
            ' one branch must be added at the same place in the other.
            strSql = strSql & "union  "
            ' This branch covers requests raised by another store. The requesting store code fills
            ' OU_CODE, the store description fills OUC_DESC, and Secdate is SYSDATE. No outlet
            ' approval rule applies here, and the destination hospital must match HoCode exactly,
            ' with no fallback.
            strSql = strSql & " SELECT DISTINCT STRMEDMAST.SRC_REQSTCODE  OU_CODE,STRMEDMAST.SRD_DATE, "
            strSql = strSql & "         STRMEDMAST.SR_NO,STRMEDMAST.SRC_SLNO,STORE.STC_DESC, "
            strSql = strSql & "      STORE.STC_DESC OUC_DESC,STRMEDMAST.SRC_REQUEST, '' ch,SYSDATE         Secdate, "
            strSql = strSql & "         NVL (SRD_PRIORITY, 'L') SRD_PRIORITY, "
            strSql = strSql & "         (SELECT DECODE (NVL (COUNT (*), 0), 0, ' ', '*') FROM strmeddetl "
            strSql = strSql & "           WHERE strmeddetl.SRC_SLNO = STRMEDMAST.SRC_SLNO AND srn_remark IS NOT NULL) remark, "
            strSql = strSql & "         NVL (STRMEDMAST.SRC_CANCEL, 'N') SRC_CANCEL, "
            strSql = strSql & "         NVL (STRMEDMAST.SRC_MHCODE, ' ') SRC_DESTMHCODE, "
            strSql = strSql & "        initcap( NVL (MULTIHOSPITAL.MHC_DESC, ' ')) MHC_DESC ,        "
            strSql = strSql & "  DECODE(nvl(STRMEDMAST.SRD_DEPAUTH,'N'),'Y',DECODE(nvl(STRMEDMAST.SRD_GENAUTH,'N'),'Y','FS','NS'),'PS') Approved ,   'S' Typ    "
            strSql = strSql & "    FROM STRMEDMAST,  strmeddetl,STORE,MULTIHOSPITAL "
            strSql = strSql & "   WHERE      MULTIHOSPITAL.MH_CODE = STRMEDMAST.SRC_MHCODE         "
            strSql = strSql & "         AND strmedmast.SRC_SLNO = strmeddetl.src_slno          "
            strSql = strSql & "         AND STORE.ST_CODE = STRMEDMAST.SRC_REQSTCODE  "
            strSql = strSql & "         AND (NVL (strmeddetl.SRN_QTY, 0) - (NVL (strmeddetl.srn_supqty, 0) + NVL (strmeddetl.SRN_CANQTY, 0))) > 0   "
            strSql = strSql & "          AND STRMEDMAST.SRC_DESTMHCODE='" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "'   "
            strSql = strSql & "         AND STRMEDMAST.SRC_reqto = 'S'          "
            strSql = strSql & "         AND STRMEDMAST.ST_CODE = '" & Replace(stcode, "'", "''") & "'  "
            If _ItCode <> "" Then
                strSql = strSql & "         AND  strmeddetl.it_code='" & Replace(_ItCode, "'", "''") & "' "
            End If
            ' The filter tests STRMEDMAST.OU_CODE even though this branch reports SRC_REQSTCODE in
            ' the OU_CODE column.
            If _OuCode <> "" Then
                strSql = strSql & "         AND  STRMEDMAST.OU_CODE='" & Replace(_OuCode, "'", "''") & "' "
            End If
            If DateFrm <> Nothing And DateTo <> Nothing Then
                strSql = strSql & "         AND STRMEDMAST.SRD_DATE >=  TO_DATE ('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')"
                strSql = strSql & "         AND STRMEDMAST.SRD_DATE <= TO_DATE ('" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            End If
            If _Filter.Trim.Length > 0 Then
                strSql = strSql & _Filter
            End If
            ' DESC NULLS LAST puts the newest requisitions first and any without a date at the
            ' end.
            strSql = strSql & "         ) ORDER BY SRD_DATE DESC NULLS LAST "
            rootCMD.CommandText = strSql

            Using dreader = rootCMD.ExecuteReader
                oDt.Load(dreader)
            End Using

            myConn.Close()

            Return oDt

        Catch ex As Exception
            ' The error is logged and Nothing is returned, so the caller cannot tell a failure
            ' from a missing result except by checking for Nothing.
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            rootCMD.Dispose()
            myConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' tmpslno is a comma-separated list of SRC_SLNO values, all processed in one transaction.
    ''' Returns "success" after commit, or Nothing after rollback when any statement fails.
    ''' </summary>
    Public Function canceldata(ByVal tmpslno As String, ByVal uscode As String, Optional ByVal cancelreason As String = "") As String
        Dim oApp As New AppSettings
        Dim rootCMD As OleDbCommand
        Dim myConn As New OleDbConnection
        rootCMD = New OleDbCommand
        Dim oReturn As String
        Dim oDt As New DataTable
        Dim oDt1 As New DataTable
        Dim strSql As String = ""
        Dim rootTrans As OleDbTransaction = Nothing
        Try
            Dim reqslno As String
            sClinicalUser = oApp.GetClinicalUser()
            myConn.ConnectionString = oApp.GetConnectionString()
            myConn.Open()
            rootCMD.Connection = myConn
            ' Every command on this connection, reads included, runs under this transaction. That
            ' is why the command's Transaction property is set before any SQL is executed.
            rootTrans = myConn.BeginTransaction()
            rootCMD.Transaction = rootTrans

            reqslno = ""
            ' The pieces are not trimmed. In "A, B" the second serial keeps its leading space,
            ' which becomes part of both the inline SQL and the UPDATE parameter.
            Dim slnonew() As String = tmpslno.Split(",")
            For t1 As Integer = 0 To slnonew.Length - 1
                reqslno = Replace(slnonew(t1), "'", "''")
                ' Clearing both tables stops rows from the previous serial from carrying over.
                ' oDt1's row count decides below whether an APPLOG row is written.
                oDt.Clear()
                oDt1.Clear()
                strSql = " SELECT STRMEDMAST.OU_CODE,    "
                strSql = strSql & "         STRMEDMAST.SRD_DATE,    "
                strSql = strSql & "         STRMEDMAST.SR_NO,    "
                strSql = strSql & "         STRMEDMAST.SRC_SLNO,    "
                strSql = strSql & "            STRMEDMAST.SRC_CANCEL, "
                strSql = strSql & "            STRMEDMAST.us_code "
                strSql = strSql & " FROM STRMEDMAST "
                ' The master row is kept only for its US_CODE, which becomes CREATED_US_CODE in
                ' the log insert.
                strSql = strSql & " where STRMEDMAST.SRC_SLNO=('" & reqslno & "') "
                rootCMD.CommandText = strSql
                Using by = rootCMD.ExecuteReader
                    oDt.Load(by)
                End Using

                ' Total supplied quantity across all lines. NVL gives 0 when the requisition has
                ' no lines.
                strSql = " SELECT  nvl(sum(STRMEDDETL.SRN_SUPQTY),0) "
                strSql = strSql & " FROM STRMEDDETL "
                strSql = strSql & " where STRMEDDETL.SRC_SLNO='" & reqslno & "' "
                rootCMD.CommandText = strSql
                Dim issqty As Object
                issqty = rootCMD.ExecuteScalar
                ' When anything has been supplied, each line's unsupplied remainder is cancelled.
                ' Otherwise the whole requisition and its lines are flagged SRC_CANCEL = 'Y'. The
                ' comparison uses late binding on the Object returned by ExecuteScalar.
                If issqty > 0 Then
                    strSql = " SELECT   STRMEDDETL.SRD_DATE,    "
                    strSql = strSql & "         STRMEDDETL.SR_NO,    "
                    strSql = strSql & "         STRMEDDETL.SRC_SLNO,   "
                    strSql = strSql & "           STRMEDDETL.IT_CODE,  "
                    strSql = strSql & "           STRMEDDETL.SRN_CANQTY, "
                    strSql = strSql & " "
                    strSql = strSql & "            STRMEDDETL.SRN_QTY,  "
                    strSql = strSql & "            STRMEDDETL.SRN_SUPQTY, "
                    strSql = strSql & "            STRMEDDETL.SRC_CANCEL "
                    strSql = strSql & "             "
                    strSql = strSql & " FROM STRMEDDETL "
                    strSql = strSql & " where STRMEDDETL.SRC_SLNO='" & reqslno & "' "
                    rootCMD.CommandText = strSql
                    Using by = rootCMD.ExecuteReader
                        oDt1.Load(by)
                    End Using
                    Dim cn As DataRow
                    Dim cancelqty As Object
                    For Each cn In oDt1.Rows
                        ' A DBNull supply counts as 0. For example, SRN_QTY 10 with SRN_SUPQTY 4
                        ' gives 6, which replaces any earlier SRN_CANQTY rather than adding to it.
                        cancelqty = cn("SRN_QTY") - If(IsDBNull(cn("SRN_SUPQTY")), 0, cn("SRN_SUPQTY"))
                        ' OleDb binds ? placeholders by the order parameters are added, so p1 to
                        ' p3 must stay in the order SRN_CANQTY, SRC_SLNO, IT_CODE.
                        strSql = "UPDATE STRMEDDETL SET SRN_CANQTY = ? WHERE SRC_SLNO = ? AND IT_CODE = ?"
                        rootCMD.CommandText = strSql
                        rootCMD.Parameters.Clear()
                        rootCMD.Parameters.AddWithValue("p1", Convert.ToString(cancelqty))
                        rootCMD.Parameters.AddWithValue("p2", slnonew(t1))
                        rootCMD.Parameters.AddWithValue("p3", cn("IT_CODE"))
                        rootCMD.ExecuteNonQuery()
                        ' Clearing the parameters leaves the command empty for the next statement,
                        ' which is built by string concatenation.
                        rootCMD.Parameters.Clear()
                    Next
                Else
                    ' This branch never fills oDt1. The log insert below is therefore skipped for
                    ' requisitions cancelled with nothing supplied.
                    strSql = "UPDATE STRMEDDETL SET SRC_CANCEL = 'Y' WHERE SRC_SLNO = '" & reqslno & "'  "
                    rootCMD.CommandText = strSql
                    rootCMD.ExecuteNonQuery()

                    strSql = "UPDATE STRMEDMAST SET SRC_CANCEL = 'Y' WHERE SRC_SLNO = '" & reqslno & "'  "
                    rootCMD.CommandText = strSql
                    rootCMD.ExecuteNonQuery()
                End If
                ' Runs only after the partial-supply branch found at least one line. The document
                ' date and SR_NO are taken from the first detail row.
                If oDt1.Rows.Count > 0 Then
                    Dim reqDate As Date = oDt1.Rows(0)("SRD_DATE")
                    strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , DA_CODE , CREATED_US_CODE )  "
                    ' The seven ? placeholders bind in order to APC_DOCNO, APD_DOCDATE, APC_AFTER,
                    ' PT_NO, US_CODE, APC_REASON and CREATED_US_CODE. Both the document number and
                    ' PT_NO receive SR_NO.
                    strSql = strSql & "VALUES ( 'PS' ,  sysdate , ? , TO_DATE (?, 'dd/MM/yyyy') , 'CANCEL PENDING REQUESTION' , '' , 'M' , ? , ? , ? , ? , '' , ? )  "
                    rootCMD.CommandText = strSql
                    rootCMD.Parameters.Clear()
                    rootCMD.Parameters.AddWithValue("p1", oDt1.Rows(0)("SR_NO"))
                    rootCMD.Parameters.AddWithValue("p2", reqDate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    rootCMD.Parameters.AddWithValue("p3", "CANCELLED BALANCE REQUISITION OF " & Convert.ToString(oDt1.Rows(0)("SR_NO")))
                    rootCMD.Parameters.AddWithValue("p4", oDt1.Rows(0)("SR_NO"))
                    rootCMD.Parameters.AddWithValue("p5", uscode)
                    rootCMD.Parameters.AddWithValue("p6", cancelreason)
                    ' If no master row was found for the serial, this indexing throws, and the
                    ' whole batch is rolled back.
                    rootCMD.Parameters.AddWithValue("p7", oDt.Rows(0)("US_CODE"))
                    rootCMD.ExecuteNonQuery()
                    rootCMD.Parameters.Clear()
                End If
                reqslno = ""
            Next
            ' The commit happens only after every serial has been processed, so one failure undoes
            ' the changes for all of them.
            rootTrans.Commit()
            myConn.Close()

            oReturn = "success"
            Return oReturn

        Catch ex As Exception
            If rootTrans IsNot Nothing Then
                If rootTrans IsNot Nothing Then rootTrans.Rollback()
            End If
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            rootCMD.Dispose()
            myConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail lines of one requisition with item description and unit alias. It uses
    ''' inner joins, so lines whose item has no meddesc or UOM row do not appear. Approved is 'Y'
    ''' only when both line authorisations are 'Y'. Returns Nothing on failure.
    ''' </summary>
    Public Function GetRequistionItemRemarks(ByVal srslno As String) As DataTable
        Dim oApp As New AppSettings
        Dim rootCMD As New OleDbCommand
        Dim myConn As New OleDbConnection
        Dim oDt As New DataTable
        Dim strSql As String = ""
        rootCMD = New OleDbCommand
        myConn = New OleDbConnection
        oDt = New DataTable
        Try


            myConn.ConnectionString = oApp.GetConnectionString()
            myConn.Open()
            rootCMD.Connection = myConn
            strSql = " SELECT  STRMEDDETL.IT_CODE ,   "
            strSql = strSql & " meddesc.itc_desc, "
            strSql = strSql & " STRMEDDETL.srn_remark, "
            strSql = strSql & " STRMEDDETL.SRN_QTY ,    "
            strSql = strSql & " STRMEDDETL.SRC_SLNO ,    "
            strSql = strSql & " STRMEDmast.SR_NO ,       "
            strSql = strSql & " STRMEDmast.SRD_DATE ,       "
            strSql = strSql & " STRMEDDETL.SRC_CANCEL ,      "
            strSql = strSql & " STRMEDDETL.SRN_SUPQTY , "
            strSql = strSql & " STRMEDDETL.SRN_ORDER , "
            strSql = strSql & " STRMEDDETL.srn_canqty, UOM.UNC_ALIAS ""UOM""  ,  "
            strSql = strSql & "  DECODE(nvl(strmeddetl.SRD_DEPAUTH,'N'),'Y',DECODE(nvl(strmeddetl.SRD_GENAUTH,'N'),'Y','Y','N'),'N') Approved   "
            strSql = strSql & " FROM STRMEDDETL , STRMEDmast,meddesc,UOM     "
            strSql = strSql & " WHERE STRMEDmast.SRC_SLNO=STRMEDDETL.src_slno   "
            strSql = strSql & " and meddesc.it_code=STRMEDDETL.it_code    And MEDDESC.UN_CODE=UOM.UN_CODE "

            ' The serial is trimmed before quoting, so surrounding spaces from the caller do not
            ' stop it from matching.
            strSql = strSql & " and ( STRMEDDETL.SRC_SLNO = '" & Replace(Trim(srslno), "'", "''") & "' ) "

            ' Lines with a remark come first, sorted by remark text, followed by lines without
            ' one. Ties are ordered by item description.
            strSql = strSql & " order by  STRMEDDETL.srn_remark nulls last ,meddesc.itc_desc  "
            rootCMD.CommandText = strSql
            Using dreader = rootCMD.ExecuteReader
                oDt.Load(dreader)
            End Using
            Return oDt
        Catch ex As Exception
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myConn.Close()
            rootCMD.Dispose()
            myConn.Dispose()
        End Try
    End Function


End Class
