' Data access routines for indents run OLE DB commands with Oracle-style SQL (NVL, DECODE,
' SYSDATE, ROWNUM). Each method opens its own connection from the AppSettings connection string
' and builds SQL with positional "?" placeholders, so values must be added in the same order as
' the placeholders appear in the text. Several methods read HoCode or UserCode from
' HttpContext.Current.Session, so they only work inside a web request. On an exception, each
' method writes to the AppSettings log file and returns a fallback (False, Nothing or 0) instead
' of throwing. SaveTaxRateEditing writes audit rows and stock updates in one transaction,
' GetReqBasedonSales turns sales history into suggested requisition quantities, and the rest are
' lookups.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.DataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Indent
Imports Cylaza.Sysatro.CAS.Utility


Partial Public Class IndentDAL

    ''' <summary>
    ''' For every DTO it writes one APPLOG audit row, then sets MRP and tax code on the matching row
    ''' of PHAMEDSTOCK and of PSTMEDSTOCK. All of this happens in a single transaction, so either
    ''' every item is saved and True is returned, or everything is rolled back and False is
    ''' returned. An empty list commits an empty transaction and returns True. The return type is
    ''' undeclared, so the Boolean comes back as Object.
    ''' </summary>
    Public Function SaveTaxRateEditing(ByVal RateEditingList As List(Of OutletRateEditingDto), ByVal ItemCode As String)
        Dim objAppSettings As New AppSettings
        Dim objcmd1 As New OleDbCommand
        Dim Scon1 As New OleDbConnection
        Dim objTblPayment As New DataTable
        Dim objTblAccountChart As New DataTable
        Dim objtransaction1 As OleDbTransaction = Nothing
        Dim strsql As String = ""
        Dim strFields As String = ""
        Dim strvalue As String = ""
        ' Opening the connection and beginning the transaction happen before the Try, so failures
        ' in those steps reach the caller as exceptions rather than as False.
        Scon1.ConnectionString = objAppSettings.GetConnectionString()

        Scon1.Open()

        objcmd1.Connection = Scon1
        objtransaction1 = Scon1.BeginTransaction()
        ' OLE DB requires every command run on a connection with a pending local transaction to
        ' carry that transaction, or execution throws.
        objcmd1.Transaction = objtransaction1

        Try
            ' This is the operating-system account of the server process, stored as APC_OSUSER. It
            ' is separate from the application user code taken from the session.
            Dim UserID As String = Environment.UserName


            For Each objItem As OutletRateEditingDto In RateEditingList

                'TAX_RATE 
                With objItem
                    'Insert APPLOG 
                    strsql = "INSERT INTO APPLOG (APC_MODULE,APD_DATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,US_CODE, "
                    strsql = strsql + " APC_MHCODE,APC_MACHINE,APC_OSUSER,APC_MODULEFROM) "
                    ' The fixed values are module 'IT', the database SYSDATE, type 'TAX RATE
                    ' EDITING', action 'M' and source 'Internal Indent'. The six placeholders
                    ' take, in order: before text, after text, user code, hospital code, machine
                    ' name and OS user.
                    strsql = strsql + " VALUES ('IT',SYSDATE,'TAX RATE EDITING', "
                    strsql = strsql + " ?, "
                    strsql = strsql + " 'M', "
                    strsql = strsql + " ?, "
                    'OLD BEFORE ; NEW AFTER 
                    strsql = strsql + " ?, "
                    strsql = strsql + " ?, "
                    strsql = strsql + " ?, "
                    strsql = strsql + " ?, "
                    strsql = strsql + " 'Internal Indent')  "


                    ' One command object is reused for three statements per item and across all
                    ' items, so old parameters must be cleared or positional binding would shift.
                    objcmd1.Parameters.Clear()


                    Dim RateEditingBefore As New OleDbParameter("?", OleDbType.VarChar)
                    ' With ItemCode "IT01" and PrevValue " 12.5 ", the stored text is " (IT01 ) :
                    ' 12.5". A Nothing PrevValue or CurrValue throws here, which rolls back the
                    ' whole batch.
                    RateEditingBefore.Value = " (" & ItemCode & " ) : " & .PrevValue.Trim().Trim()
                    objcmd1.Parameters.Add(RateEditingBefore)

                    Dim RateEditingAfter As New OleDbParameter("?", OleDbType.VarChar)
                    RateEditingAfter.Value = " (" & ItemCode & " ) : " & .CurrValue.Trim().Trim()
                    objcmd1.Parameters.Add(RateEditingAfter)

                    ' Concatenating with "" turns a missing session key (Nothing) into an empty
                    ' string, so the parameter is never null.
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("UserCode") & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode") & ""
                    ' This is the host name of the web server, not of the client browser.
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = System.Net.Dns.GetHostName
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = UserID.Trim()


                    objcmd1.CommandText = strsql
                    objcmd1.ExecuteNonQuery()

                    ' The stock row is identified by item, document number, document type, serial
                    ' number and the session hospital code. The affected-row count is ignored, so
                    ' an item that matches no row still counts as success.
                    strsql = " UPDATE PHAMEDSTOCK "
                    strsql = strsql + "  SET  ITN_MRP = ?, "
                    strsql = strsql + "       TX_CODE = ? "
                    strsql = strsql + " WHERE IT_CODE = ? "
                    strsql = strsql + "       AND ITC_DOCNO = ? "
                    strsql = strsql + "       AND ITC_DOCTYPE = ? "
                    strsql = strsql + "       AND ITC_SLNO = ? "
                    strsql = strsql + "       AND PHC_MHCODE = ? "

                    objcmd1.Parameters.Clear()
                    ' MRP and tax code are bound as VarChar, so the database converts them to the
                    ' column types.
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .Mrp & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .TaxCode & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = ItemCode & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .ItemDocNo & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .DocType & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .SlNo & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode") & ""

                    objcmd1.CommandText = strsql
                    objcmd1.ExecuteNonQuery()


                    ' This repeats the same change for PSTMEDSTOCK, whose hospital column is
                    ' PSC_MHCODE. It runs in the same transaction so the two stock tables change
                    ' together.
                    strsql = " UPDATE PSTMEDSTOCK "
                    strsql = strsql + " SET   ITN_MRP = ?, "
                    strsql = strsql + "       TX_CODE = ? "
                    strsql = strsql + " WHERE IT_CODE = ? "
                    strsql = strsql + "       AND ITC_DOCNO = ? "
                    strsql = strsql + "       AND ITC_DOCTYPE = ? "
                    strsql = strsql + "       AND ITC_SLNO = ? "
                    strsql = strsql + "       AND PSC_MHCODE = ? "

                    objcmd1.Parameters.Clear()
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .Mrp & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .TaxCode & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = ItemCode & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .ItemDocNo & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .DocType & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = .SlNo & ""
                    objcmd1.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode") & ""


                    objcmd1.CommandText = strsql
                    objcmd1.ExecuteNonQuery()
                End With

            Next

            ' The commit comes only after the loop, so a failure partway through the list never
            ' leaves some items saved.
            objtransaction1.Commit()
            Scon1.Close()
            Return True

        Catch ex As Exception
            ' Rollback also removes the APPLOG rows already inserted, so the audit trail only
            ' records committed edits.
            objtransaction1.Rollback()
            ' The log line carries class name, method name, exception message and request URL.
            ' RawUrl needs HttpContext.Current to be present.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objcmd1.Dispose()
            Scon1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' It suggests requisition quantities for store StCode and outlet OuCode. Non-cancelled sales
    ''' per item from Fdate through Tdate are averaged per day and projected over Days. Stock
    ''' already at the outlet (OQOH) is subtracted, and the result is rounded to strip multiples.
    ''' Only items that sold in the range appear. Returns Nothing on any error.
    ''' </summary>
    Public Function GetReqBasedonSales(ByVal Fdate As Date, ByVal Tdate As Date, ByVal Days As String, ByVal OuCode As String,
                                       ByVal StCode As String, ByVal MhCode As String, ByVal MtCode As String) As DataTable
        Dim Scon As New OleDbConnection
        Dim Sqlcmd As New OleDbCommand
        Dim StrSql As String
        Dim objAppSettings As New AppSettings
        Dim objExeccmd As OleDbTransaction
        Dim CentMaintained As Boolean
        Dim Result_sqlTable As New DataTable

        Dim DefaultDays As Integer = 1


        Try
            Scon.ConnectionString = objAppSettings.GetConnectionString
            Scon.Open()
            Sqlcmd.Connection = Scon
            ' In central-hospital mode, each subquery below gets a hospital-code filter: MhCode
            ' when given, otherwise the session HoCode.
            CentMaintained = GetHospitalSettings().CentralHospital

            If MhCode = "" Then MhCode = ""

            ' Both ends of the range are counted: 1st to 10th of a month gives 10. A Tdate one day
            ' before Fdate gives 0, which is replaced by 1 below so the SQL never divides by zero.
            DefaultDays = DateDiff("d", Fdate, Tdate) + 1

            If DefaultDays = 0 Then DefaultDays = 1

            ' Days is normalised through an invariant parse, so "7.50" becomes "7.5" and can be
            ' embedded in the SQL text with a '.' separator. Non-numeric input throws
            ' FormatException, and the method returns Nothing.
            Days = Double.Parse(Days, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)

            ' ITEMSLNO, ITEMORDER and SLNO are the same row number, ordered by INITCAP(ITC_DESC).
            ' The quoted and zero columns are constant defaults for the caller's grid.
            StrSql = " SELECT ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) ITEMSLNO,'' DBSERIALNO,'N' ITEMCANCEL, "
            StrSql = StrSql + " ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) ITEMORDER,ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) SLNO,"
            StrSql = StrSql + " IT_CODE MEDCODE,ITC_ALIAS MEDALIAS,MC_CODE MEDCATCODE,MCC_DESC MEDCATNAME,ITC_DESC MEDNAME, "
            StrSql = StrSql + " '' REORDERLEVEL,0 REOLEVEL,0 REOQTY,UNC_ALIAS UOM,'' REMARKS,NVL(ITC_ASSESTITEM,'N') ASSET,QOH,OQOH,BDN_QTY SALES,"
            StrSql = StrSql + "   NVL("
            StrSql = StrSql + "   CASE"
            ' Let R = ROUND(BDN_QTY/DefaultDays*Days - OQOH) and S = ITN_STRIP. If MOD(R,S) is at
            ' least S/2 and above 0, R is rounded up to the next multiple of S. Otherwise, an S
            ' divisible by 10 rounds R down to a multiple of 10. An S below 10, or one whose last
            ' digit is under 5, rounds R down to a multiple of S. Any other S leaves R as is.
            ' Example: 300 sold in 10 days, Days 7, OQOH 5, S 10 gives R 205, MOD 5, so QTY is
            ' 210.
            StrSql = StrSql + "     WHEN MOD(ROUND( ((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH ),ITN_STRIP ) >=(ITN_STRIP/2)"
            StrSql = StrSql + "     AND MOD(ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH ),ITN_STRIP)  > 0"
            StrSql = StrSql + "   THEN (ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH)+(ITN_STRIP-MOD(ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH),ITN_STRIP)))"
            StrSql = StrSql + "   ELSE "
            StrSql = StrSql + "       CASE "
            StrSql = StrSql + "             WHEN MOD(ITN_STRIP,10)=0 "
            StrSql = StrSql + "             THEN (ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH) - MOD(ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH) ,10)) "
            StrSql = StrSql + "       ELSE "
            StrSql = StrSql + "           CASE"
            StrSql = StrSql + "             WHEN MOD(ITN_STRIP,10)=ITN_STRIP OR MOD(ITN_STRIP,10)<5"
            StrSql = StrSql + "             THEN (ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH) - MOD(ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH),ITN_STRIP))"
            StrSql = StrSql + "             ELSE ROUND(((BDN_QTY/" & DefaultDays & ")*" & Days & ")-OQOH)"
            StrSql = StrSql + "           END "
            StrSql = StrSql + "       END "
            StrSql = StrSql + "   END ,0) QTY,"
            ' ACT_REQ is the plain average daily sale and is not multiplied by Days.
            StrSql = StrSql + " (BDN_QTY/" & DefaultDays & ") ACT_REQ,MEDSTRIPS,BOX,UNIT "
            StrSql = StrSql + " FROM ( "
            StrSql = StrSql + " SELECT MEDDESC.ITC_DESC,MEDDESC.IT_CODE,MEDDESC.ITC_ALIAS,MEDCATEGORY.MC_CODE,MEDCATEGORY.MCC_DESC,"
            StrSql = StrSql + " UOM.UNC_ALIAS,MEDDESC.ITC_DESC MEDNAME,MEDDESC.ITC_ASSESTITEM, "
            ' OQOH totals the outlet's PHAMEDDETL stock for the same item, outlet and hospital
            ' code as the sales group, or 0 when there is none.
            StrSql = StrSql + " NVL((SELECT SUM(NVL(PHAMEDDETL.ITN_QOH,0)) FROM PHAMEDDETL     "
            StrSql = StrSql + " WHERE PHAMEDDETL.IT_CODE=PBILLDETL.IT_CODE                     "
            StrSql = StrSql + " AND PHAMEDDETL.OU_CODE=PBILLDETL.OU_CODE                       "
            StrSql = StrSql + " AND PHAMEDDETL.PHC_MHCODE=PBILLDETL.MH_CODE )   ,0)  OQOH,      "
            StrSql = StrSql + "   NVL(STORESTOCK.ITN_QOH,0) QOH,  "
            StrSql = StrSql + " NVL(PBILLDETL.BDN_QTY,0) BDN_QTY,"
            ' A null or zero strip or pack size becomes 1, so the outer MOD and rounding never
            ' work with zero. BOX is pack times strip: pack 10 and strip 15 give 150.
            StrSql = StrSql + " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP, "
            StrSql = StrSql + " (DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)))*"
            StrSql = StrSql + " (DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1))) BOX,"
            StrSql = StrSql + " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,'N' Unit "
            StrSql = StrSql + "  FROM MEDDESC,TAX,UOM,MEDCATEGORY,MEDSTORE,"
            ' Sales are summed per item, outlet and hospital code. Fdate starts at 00:00:00 and
            ' Tdate ends at 23:59:59, so both whole days count. The dd/MM/yyyy invariant format
            ' matches the TO_DATE mask.
            StrSql = StrSql + "  ( SELECT NVL(SUM(NVL(BDN_QTY,0)),0) BDN_QTY,PBILLDETL.IT_CODE,PBILLDETL.OU_CODE,PBILLDETL.MH_CODE FROM PBILLDETL"
            StrSql = StrSql + "  WHERE NVL(PBILLDETL.BDC_CANCEL, 'N') = 'N'  "
            StrSql = StrSql + "  AND PBILLDETL.BMD_DATE  BETWEEN  "
            StrSql = StrSql + "  TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
            StrSql = StrSql + "  TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' Parameters are added at the exact point their "?" is appended, which keeps the
            ' positional order right. A new filter must follow the same pattern. If the session
            ' has no HoCode, ToString throws and the method returns Nothing.
            If CentMaintained = True Then
                If MhCode.Trim.Length > 0 Then
                    StrSql = StrSql + " AND PBILLDETL.MH_CODE= ?"
                    Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = MhCode.Trim
                Else
                    StrSql = StrSql + " AND PBILLDETL.MH_CODE= ?"
                    Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode").ToString.Trim
                End If
            End If
            StrSql = StrSql + "  GROUP BY PBILLDETL.IT_CODE,PBILLDETL.OU_CODE,PBILLDETL.MH_CODE"
            StrSql = StrSql + "  ) PBILLDETL,"
            ' STORESTOCK gives each item's quantity on hand per store from PSTMEDDETL. It is
            ' filtered by hospital code only in central mode.
            StrSql = StrSql + "    (  SELECT NVL(PSTMEDDETL.ITN_QOH,0) ITN_QOH ,IT_CODE,ST_CODE FROM PSTMEDDETL   "

            If CentMaintained = True Then
                If MhCode.Trim.Length > 0 Then
                    StrSql = StrSql + " WHERE PSC_MHCODE= ?"
                    Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = MhCode.Trim
                Else
                    StrSql = StrSql + " WHERE PSC_MHCODE= ?"
                    Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode").ToString.Trim
                End If
            End If

            StrSql = StrSql + "    ) STORESTOCK "
            ' These are inner joins, so an item is dropped unless it has tax, category, UOM and
            ' MEDSTORE rows, is active ('Y') and not blocked, and has stock rows for store StCode.
            StrSql = StrSql + "  WHERE PBILLDETL.IT_CODE = MEDDESC.IT_CODE "
            StrSql = StrSql + "  AND PBILLDETL.IT_CODE=MEDSTORE.IT_CODE "
            StrSql = StrSql + "  AND TAX.TX_CODE=MEDDESC.TX_CODE "
            StrSql = StrSql + "  AND MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE "
            StrSql = StrSql + "  AND UOM.UN_CODE=MEDDESC.UN_CODE "
            StrSql = StrSql + "  AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
            StrSql = StrSql + "  AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            StrSql = StrSql + "  AND STORESTOCK.IT_CODE=MEDSTORE.IT_CODE  "
            StrSql = StrSql + "  AND STORESTOCK.ST_CODE=MEDSTORE.ST_CODE  "
            StrSql = StrSql + "  AND MEDSTORE.ST_CODE=? "
            Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = StCode & ""
            StrSql = StrSql + "  AND PBILLDETL.OU_CODE =? "
            Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = OuCode & ""
            ' When the outlet setting OutletItemReq is on, items are limited to those already
            ' present in PHAMEDDETL for this outlet, and for the hospital code in central mode.
            If GetOutletSettings("", "").OutletItemReq Then
                StrSql = StrSql + " AND MEDDESC.IT_CODE IN ( "
                StrSql = StrSql + " SELECT IT_CODE FROM  PHAMEDDETL  "
                StrSql = StrSql + "     WHERE PHAMEDDETL.OU_CODE = ? "
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = OuCode & ""
                If CentMaintained = True Then
                    If MhCode.Trim.Length > 0 Then
                        StrSql = StrSql + " AND PHAMEDDETL.PHC_MHCODE= ?"
                        Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = MhCode.Trim
                    Else
                        StrSql = StrSql + " AND PHAMEDDETL.PHC_MHCODE= ?"
                        Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode").ToString.Trim
                    End If
                End If
                StrSql = StrSql + " ) "
            End If

            ' An MtCode of "0" means no medicine-type filter.
            If MtCode <> "0" Then
                StrSql = StrSql + " AND MEDDESC.MT_CODE=? "
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = MtCode & ""
            End If

            ' This closes the inner FROM subquery, so the final ORDER BY sorts the outer rows by
            ' description.
            StrSql = StrSql + " ) ORDER BY ITC_DESC ASC "
            Sqlcmd.CommandText = StrSql
            Dim Result_sqlReader As OleDbDataReader = Sqlcmd.ExecuteReader()
            ' DataTable.Load reads every row, and the Using block closes the reader before the
            ' connection is disposed in Finally.
            Using (Result_sqlReader)
                Result_sqlTable.Load(Result_sqlReader)
            End Using
            Return Result_sqlTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objExeccmd IsNot Nothing Then objExeccmd.Rollback()
            Return Nothing
        Finally
            Sqlcmd.Dispose()
            Scon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' It returns a one-row table whose BDN_QTY is the total non-cancelled quantity sold for one
    ''' item at one outlet, from FDate 00:00:00 through TDate 23:59:59. It is 0 when nothing sold,
    ''' because of the outer NVL on SUM. A Nothing ItCode or OuCode throws on Trim, so the method
    ''' returns Nothing.
    ''' </summary>
    Public Function GetSaleQty(ByVal ItCode As String, ByVal OuCode As String, ByVal FDate As Date, ByVal TDate As Date) As DataTable
        Dim objAppSettings As New AppSettings
        Dim Scon As New OleDbConnection
        Dim Sqlcmd As New OleDbCommand
        Dim StrSql As String = ""
        Dim Result_sqlTable As New DataTable
        Try
            Scon.ConnectionString = objAppSettings.GetConnectionString
            Scon.Open()
            Sqlcmd.Connection = Scon

            StrSql = "  SELECT NVL(SUM(NVL(BDN_QTY,0)),0) BDN_QTY FROM PBILLDETL"
            StrSql = StrSql + "  WHERE NVL(PBILLDETL.BDC_CANCEL, 'N') = 'N'  "
            StrSql = StrSql + "  AND PBILLDETL.BMD_DATE  BETWEEN  "
            StrSql = StrSql + "  TO_DATE ('" & FDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
            StrSql = StrSql + "  TO_DATE ('" & TDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            StrSql = StrSql + "  AND PBILLDETL.OU_CODE = ? "
            Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = OuCode.Trim.ToString
            StrSql = StrSql + "  AND PBILLDETL.IT_CODE = ? "
            Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = ItCode.Trim.ToString
            ' Unlike GetReqBasedonSales, there is no hospital-code argument. Central mode always
            ' filters by the session HoCode.
            If (GetHospitalSettings.CentralHospital = True) Then
                StrSql = StrSql + " AND PBILLDETL.MH_CODE= ?"
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = HttpContext.Current.Session("HoCode").ToString.Trim
            End If

            Sqlcmd.CommandText = StrSql
            Using Result_sqlReader As OleDbDataReader = Sqlcmd.ExecuteReader()
                Result_sqlTable.Load(Result_sqlReader)
            End Using

            Return Result_sqlTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Sqlcmd.Dispose()
            Scon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' It lists active medicine types. If sWord is given, it matches case-insensitively against
    ''' code, alias or description, with UPPER on the columns and ToUpper on the word. sFilter is
    ''' appended as raw SQL after the WHERE conditions, so it must be a fragment such as " AND ...".
    ''' </summary>
    Public Function GetMedType(Optional ByVal sWord As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim Scon As New OleDbConnection
        Dim Sqlcmd As New OleDbCommand
        Dim StrSql As String = ""
        Dim Result_sqlTable As New DataTable
        Try
            Scon.ConnectionString = objAppSettings.GetConnectionString
            Scon.Open()
            Sqlcmd.Connection = Scon

            StrSql = "  SELECT INITCAP(MTC_DESC) MTC_DESC,MTC_ALIAS,MT_CODE FROM MEDTYPE  "
            StrSql = StrSql & " WHERE NVL(MTC_STATUS,'N')='Y' "

            If sWord.Trim.Length > 0 Then
                ' Each "?" is positional, so the search word is bound three times, once per LIKE.
                StrSql = StrSql & " AND ( UPPER(MEDTYPE.MT_CODE) LIKE '%' || ? || '%' OR UPPER(MEDTYPE.MTC_ALIAS) LIKE '%' || ? || '%' OR UPPER(MEDTYPE.MTC_DESC) LIKE '%' || ? || '%') "
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sWord.ToUpper()
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sWord.ToUpper()
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sWord.ToUpper()
            End If

            If sFilter <> "" Then
                StrSql = StrSql + sFilter
            End If

            StrSql = StrSql + " ORDER BY MTC_DESC "
            ' Without sFilter, the sorted query is wrapped so ROWNUM applies after ORDER BY,
            ' giving the first 50 types alphabetically. With sFilter, no row cap applies.
            If sFilter = "" Then StrSql = "SELECT * FROM (" & StrSql & ") WHERE ROWNUM <= 50"
            Sqlcmd.CommandText = StrSql

            Using Result_sqlReader As OleDbDataReader = Sqlcmd.ExecuteReader()
                Result_sqlTable.Load(Result_sqlReader)
            End Using

            Return Result_sqlTable
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " &
                                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Sqlcmd.Dispose()
            Scon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' It counts ASSIGN_OUTLET rows for a user and module. For module "PS", sOuCode is matched
    ''' against OUC_STCODE, and for any other module against OU_CODE. The scalar COUNT is converted
    ''' to Integer implicitly because Option Strict is Off. Errors also return 0, so the caller sees
    ''' the same value as "not assigned".
    ''' </summary>
    Public Function CheckSavedOutletMarking(ByVal sUsCode As String, ByVal sOuCode As String, ByVal CModule As String) As Integer
        Dim objAppSettings As New AppSettings
        Dim Scon As New OleDbConnection
        Dim Sqlcmd As New OleDbCommand
        Dim StrSql As String = ""
        Dim cum_qoh As Integer = 0
        Try
            Scon.ConnectionString = objAppSettings.GetConnectionString
            Scon.Open()
            Sqlcmd.Connection = Scon

            If CModule = "PS" Then
                StrSql = "select count(OUC_STCODE) cnt FROM ASSIGN_OUTLET where US_CODE=? AND OUC_CMODULE=?  AND ASSIGN_OUTLET.OUC_STCODE=?  "
                Sqlcmd.CommandText = StrSql
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sUsCode & ""
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = CModule & ""
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sOuCode & ""
                cum_qoh = Sqlcmd.ExecuteScalar
            Else
                StrSql = "select count(OU_CODE) cnt from ASSIGN_OUTLET where US_CODE=? AND OUC_CMODULE=?  AND ASSIGN_OUTLET.OU_CODE=?  "
                Sqlcmd.CommandText = StrSql
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sUsCode & ""
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = CModule & ""
                Sqlcmd.Parameters.Add("?", OleDbType.VarChar).Value = sOuCode & ""
                cum_qoh = Sqlcmd.ExecuteScalar
            End If
            Scon.Close()

            Return cum_qoh
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return 0
        Finally
            Sqlcmd.Dispose()
            Scon.Dispose()
        End Try
    End Function

End Class
