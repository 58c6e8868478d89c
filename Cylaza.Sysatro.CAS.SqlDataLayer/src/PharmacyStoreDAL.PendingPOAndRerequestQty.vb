' Provides data access for pharmacy store purchase work: listing open purchase order lines with
' local and store stock, recording re-requested quantities as a new indent, listing approved
' purchase bills, reading stock transfer lines, and reading and updating mandatory-field settings.
' Every method opens an OleDb connection from the application connection string and binds
' positional "?" parameters, many taken from the HoCode, StoreCounter and UserCode session keys of
' the current HTTP request. Failures are mostly logged through SaveTextToFile and turned into
' Nothing, False or "". The purchase order list, purchase bill and transfer readers use the
' class's shared connection and command fields and dispose them in Finally. The other methods
' create their own, and the two writers run all their statements in one transaction so that a
' failure rolls back everything.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web

Partial Public Class PharmacyStoreDAL


#Region "Pending PO Details"


    ''' <summary>
    ''' Returns one row per approved purchase order line that is not cancelled or closed, is linked
    ''' to an indent and still has ordered or free quantity left to supply, within the Fdate..Tdate
    ''' range for the session HoCode and the given store. On any error it logs and returns Nothing,
    ''' so callers must tell Nothing apart from an empty table.
    ''' </summary>
    Public Function GetPendingPOList(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal stcode As String = "", Optional ByVal hocode As String = "") As System.Data.DataTable
        Dim SQL As String = ""
        Dim POdetails As New DataTable
        Try
            ' The instance-level connection and command are reused here and disposed in Finally,
            ' whether the query succeeds or fails.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' SL numbers the rows 1..n by order date, newest first, in step with the final ORDER
            ' BY on date.
            SQL = "SELECT ROW_NUMBER () OVER ( ORDER BY PORDMAST.POD_DATE DESC ) SL, POC_INCSLNO,"
            SQL = SQL + "  PORDMAST.POC_SLNO, "
            SQL = SQL + "  PORDMAST.PO_NO, "
            SQL = SQL + "  TO_CHAR (PORDMAST.POD_DATE, 'dd/MM/yyyy') POD_DATE, "
            SQL = SQL + "  Pordmast.Su_Code, "
            SQL = SQL + "  Initcap (Supplier.Suc_Name) Suc_Name, "
            SQL = SQL + "  Pod_Validupto, NVL(PORDDETL.PON_ACTQTY,0) PON_ACTQTY, NVL(Porddetl.PON_ACTFREE,0) PON_ACTFREE, "
            ' Pending quantities are ordered minus supplied, with NVL turning missing values into
            ' zero; e.g. 100 ordered and 60 supplied gives PDN_QTY 40.
            SQL = SQL + "  NVL(PORDDETL.PON_ACTQTY,0) - NVL(PORDDETL.PDN_SUPQTY,0) PDN_QTY, "
            SQL = SQL + "  NVL(Porddetl.PON_ACTFREE,0) - NVL(Porddetl.PDN_SUPFRQTY,0) Pdn_Free, "
            SQL = SQL + "  NVL(Porddetl.Pdn_Rate,0) Pdn_Rate, "
            SQL = SQL + "  PORDDETL.it_code,meddesc.itc_desc, "
            ' The medicine type name comes from the indent the line was raised against; as a
            ' scalar subquery it must yield at most one row per line.
            SQL = SQL + "  (SELECT initcap(MTC_DESC) "
            SQL = SQL + "  FROM medtype,INDENTMAST "
            SQL = SQL + "  WHERE Medtype.Mt_Code=Indentmast.Inc_Mtcode AND INDENTMAST.INC_SLNO(+)=Porddetl.POC_INCSLNO "
            SQL = SQL + "  )Meditype, "
            SQL = SQL + "  NVL( "
            SQL = SQL + "  (SELECT NVL( "
            SQL = SQL + "    CASE "
            ' Breakable items show stock as "packs.loose": total units = packs × ITN_BREAKQTY +
            ' loose, split into whole packs and remainder. E.g. 3 packs, 4 loose and a break
            ' quantity of 10 give 34 units, shown as "3.4". The dot is a separator, not a decimal
            ' point, so 3 packs and 12 loose of 15 read "3.12". Other items show the plain pack
            ' total.
            SQL = SQL + "      WHEN MAX(M.ITC_BREAKABLE)      ='Y' "
            SQL = SQL + "      AND SUM(NVL(M.ITN_BREAKQTY,0)) > 0 "
            SQL = SQL + "      THEN FLOOR(((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)))/ MAX(NVL(M.ITN_BREAKQTY,0))) "
            SQL = SQL + "        || '.' "
            SQL = SQL + "        || mod((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)), MAX(NVL(M.ITN_BREAKQTY,0))) "
            SQL = SQL + "      ELSE TO_CHAR(SUM(PHAMEDSTOCK.ITN_QTY)) "
            SQL = SQL + "    END,0) "
            SQL = SQL + "  FROM PHAMEDSTOCK, "
            SQL = SQL + "    MEDDESC M , "
            SQL = SQL + "    pharmacy "
            SQL = SQL + "  WHERE PORDDETL.it_code     =PHAMEDSTOCK.it_code "
            SQL = SQL + "  AND M.it_code              =PHAMEDSTOCK.it_code "
            SQL = SQL + "  AND Pharmacy.Ou_Code       =Phamedstock.Ou_Code "
            ' This is the first positional parameter; the session HoCode limits local stock to
            ' that unit.
            SQL = SQL + "  AND PHAMEDSTOCK.phc_mhcode =?"
            SQL = SQL + "  ),0)Loc_Stock, "
            SQL = SQL + "  NVL( "
            ' Store stock sums PSTMEDSTOCK for the item in the session HoCode and the given store;
            ' these two placeholders are the second and third parameters.
            SQL = SQL + "  (SELECT NVL(SUM(PSTMEDSTOCK.ITN_QTY),0) "
            SQL = SQL + "  FROM PSTMEDSTOCK "
            SQL = SQL + "  WHERE Pstmedstock.It_Code =PORDDETL.It_Code "
            SQL = SQL + "  AND Pstmedstock.Psc_Mhcode=?"
            SQL = SQL + "  AND PSTMEDSTOCK.st_code   =?"
            SQL = SQL + "  ),0)store_stk "
            SQL = SQL + "FROM PORDMAST, "
            SQL = SQL + "  PORDDETL, "
            SQL = SQL + "  Supplier ,MEDDESC "
            SQL = SQL + "  WHERE Supplier.Su_Code(+)        = Pordmast.Su_Code  and MEDDESC.it_code=porddetl.it_code   "
            SQL = SQL + "AND Pordmast.Poc_Slno            =Porddetl.Poc_Slno "
            SQL = SQL + "AND NVL(PORDMAST.POC_CANCEL,'N') ='N' AND PORDDETL.in_no                 IS NOT NULL "
            SQL = SQL + " And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            ' A line stays only while ordered plus free differs from supplied plus supplied free,
            ' and neither supplied quantity exceeds its ordered counterpart. E.g. 100+10 ordered
            ' and 60+10 supplied keeps the line with 40 paid and 0 free pending, while 100+10
            ' ordered and 100+10 supplied drops it.
            SQL = SQL + "AND NVL(PORDMAST.POC_CLOSE,'N')  ='N' " & _
                                       " and ((NVL(PORDDETL.PON_ACTQTY,0)+NVL(PORDDETL.PON_ACTFREE,0))-" & _
                                       "(NVL(PORDDETL.PDN_SUPQTY,0)+NVL(PORDDETL.PDN_SUPFRQTY,0)))<>0  " & _
                                       " AND NVL(PORDDETL.PON_ACTQTY,0)  >= NVL(PORDDETL.PDN_SUPQTY,0)" & _
                                       " and NVL(PORDDETL.PON_ACTFREE,0)  >= NVL(PORDDETL.PDN_SUPFRQTY,0) "

            SQL = SQL + "AND PORDMAST.POC_MHCODE          =? "
            SQL = SQL + "AND PORDMAST.ST_CODE             =? "

            ' The range covers whole days, from Fdate at 00:00:00 through Tdate at 23:59:59;
            ' GetDateString has to produce dd/MM/yyyy to fit the to_date mask.
            SQL = SQL + "AND PORDMAST.POD_DATE >=to_date('" & New ClassDbFunctions().GetDateString(Fdate, "dd/MM/yyyy") & " 00:00:00 ', 'dd/MM/yyyy hh24:mi:ss')   "
            SQL = SQL + "AND PORDMAST.POD_DATE <=to_date('" & New ClassDbFunctions().GetDateString(Tdate, "dd/MM/yyyy") & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss')  "
            ' Only orders with a recorded approving user are listed.
            SQL = SQL + "AND PO_APPR_USR                 IS NOT NULL "
            SQL = SQL + "ORDER BY Pordmast.Pod_Date DESC, "
            SQL = SQL + "  PORDMAST.PO_NO"
            _OleDbCommand.CommandText = SQL
            ' OleDb binds "?" by position, not by name, so these five values must follow the
            ' placeholders in order: HoCode for local stock, then HoCode and stcode for store
            ' stock, then HoCode and stcode for the order filter. An empty stcode is bound as an
            ' empty string, which Oracle treats as null, so it matches no store.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            _OleDbCommand.Parameters.AddWithValue("?", If(CObj(stcode), DBNull.Value))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            _OleDbCommand.Parameters.AddWithValue("?", If(CObj(stcode), DBNull.Value))
            ' Load copies every row into the DataTable before Using closes the reader.
            Using RDMedication As OleDbDataReader = _OleDbCommand.ExecuteReader
                POdetails.Load(RDMedication)
            End Using
            Return POdetails

        Catch ex As Exception
            ' Logs the class and method names, the message and the raw URL of the current request;
            ' the method then returns Nothing.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Turns re-requested quantities on pending PO lines into a new indent. It creates the indent
    ''' header, updates each matching PO line with the new quantities and remarks, runs the PO close
    ''' routine for it, and copies the original indent line into the new indent with the
    ''' re-requested quantities. POCSLNO supplies the remarks, original indent serial and re-request
    ''' quantities, while NewPOCSLNO supplies the edited values; entries are paired by it_code.
    ''' Returns True after commit and False after rollback.
    ''' </summary>
    Public Function UpdateRerequestQty(ByVal POCSLNO As List(Of POPendingList), ByVal NewPOCSLNO As List(Of POPendingList)) As Boolean
        Dim appsettings As New AppSettings
        Dim dtSearch As DataTable
        Dim sqlTrace As String

        ' This local connection and command hide the class fields of the same name, so the shared
        ' ones used by the read methods are left untouched.
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _sqlCom As New OleDb.OleDbCommand
        Dim SlNo As String = ""
        Dim Fincyear As String = ""

        dtSearch = New DataTable
        Dim result As Integer = -1

        SlNo = ""

        _sqlCon.ConnectionString = appsettings.GetConnectionString()
        _sqlCon.Open()
        _sqlCom.Connection = _sqlCon

        Dim _OleDbTransaction As OleDb.OleDbTransaction

        ' The connection is opened and the transaction begun outside Try, so an error at that
        ' stage reaches the caller instead of returning False.
        _OleDbTransaction = _sqlCon.BeginTransaction
        _sqlCom.Transaction = _OleDbTransaction

        Try

            '' Finance Year checking ''
            Dim finyear = (New SettingsDAL).GetFinancialYear(Date.Now.Date)


            ' FB_LAST_INDSLNO receives the current calendar year as a literal and the session
            ' HoCode. Its result becomes the new indent serial used for the header and every
            ' detail row, while the financial year fetched just above goes into IND_FINYEAR.
            sqlTrace = " select  FB_LAST_INDSLNO (" & DateTime.Now.ToString("yyyy") & ", ?) from dual"
            _sqlCom.CommandText = sqlTrace
            _sqlCom.Parameters.Clear()
            _sqlCom.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            SlNo = _sqlCom.ExecuteScalar
            ' GEN_INDENTNO builds the indent number from the session store counter; the result is
            ' held in Fincyear and written to IN_NO.
            sqlTrace = "  select  GEN_INDENTNO (?) from dual"
            _sqlCom.CommandText = sqlTrace
            _sqlCom.Parameters.Clear()
            _sqlCom.Parameters.AddWithValue("?", If(HttpContext.Current.Session("StoreCounter"), DBNull.Value))
            Fincyear = _sqlCom.ExecuteScalar

            ' The header has type 'H', is dated by the database clock and is flagged 'Y' as a
            ' re-request. Parameters bind in this order: serial, indent number, user, store
            ' counter, financial year and HoCode.
            sqlTrace = " INSERT INTO ""INDENTMAST"" (""INC_SLNO"", "
            sqlTrace += "                          ""IN_NO"", "
            sqlTrace += "                          ""IND_DATE"", "
            sqlTrace += "                          ""INC_TYPE"", "
            sqlTrace += "                          ""US_CODE"", "
            sqlTrace += "                          ""ST_CODE"", "
            sqlTrace += "                          ""IND_FINYEAR"", "
            sqlTrace += "                          ""INC_REREQUEST"", "
            sqlTrace += "                          ""INC_MHCODE"") VALUES ("
            sqlTrace += "    ?,?,"
            sqlTrace += "                         sysdate, "
            sqlTrace += "                          'H', "
            sqlTrace += "                          ?, "
            sqlTrace += "                          ?, "
            sqlTrace += "                          ?, "

            sqlTrace += "                          'Y', " '' rerequest value
            sqlTrace += "                          ? )"

            _sqlCom.CommandText = sqlTrace
            _sqlCom.Parameters.Clear()
            _sqlCom.Parameters.AddWithValue("?", SlNo.Trim)
            _sqlCom.Parameters.AddWithValue("?", Fincyear.Trim)
            _sqlCom.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
            _sqlCom.Parameters.AddWithValue("?", If(HttpContext.Current.Session("StoreCounter"), DBNull.Value))
            _sqlCom.Parameters.AddWithValue("?", If(CObj(finyear), DBNull.Value))
            _sqlCom.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            Result = _sqlCom.ExecuteNonQuery()


            ' For each original line, every new entry with the same it_code updates its PO line,
            ' so duplicate entries for one item repeat the update and the last one wins. New
            ' entries with no matching original are ignored.
            For Each POCSLNO1 As POPendingList In POCSLNO
                For Each REsultPOCSLNO As POPendingList In NewPOCSLNO
                    If POCSLNO1.it_code = REsultPOCSLNO.it_code Then
                        sqlTrace = "update PORDDETL set "
                        ' Quantities come from the new entry and remarks from the original one;
                        ' the PO line is located by the new entry's POC_SLNO and it_code.
                        sqlTrace += " PON_REREQQTY =?, PON_REREQFREE= ?,PDN_SUPQTY=?,POC_REQUESTREMARKS=?,PDN_SUPFRQTY=?"
                        sqlTrace += " where POC_SLNO =? AND IT_CODE= ?"
                        _sqlCom.CommandText = sqlTrace
                        _sqlCom.Parameters.Clear()
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(REsultPOCSLNO.pon_rereqqty), DBNull.Value))
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(REsultPOCSLNO.pon_rereqfree), DBNull.Value))
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(REsultPOCSLNO.PDN_SUPQTY), DBNull.Value))
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(POCSLNO1.REMARKS), DBNull.Value))
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(REsultPOCSLNO.PDN_SUPFRQTY), DBNull.Value))
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(REsultPOCSLNO.POC_SLNO), DBNull.Value))
                        _sqlCom.Parameters.AddWithValue("?", If(CObj(REsultPOCSLNO.it_code), DBNull.Value))
                        _sqlCom.ExecuteNonQuery()

                        ' The close routine is called inside an anonymous PL/SQL block so it runs
                        ' as a statement within the same transaction; its return value is
                        ' discarded. It runs once per matched update.
                        sqlTrace = "declare result number;"
                        sqlTrace += "  begin"
                        sqlTrace += "  result := fb_poclosupdt(?);"
                        sqlTrace += "  end;"
                        _sqlCom.CommandText = sqlTrace
                        _sqlCom.Parameters.Clear()
                        _sqlCom.Parameters.AddWithValue("?", Trim(REsultPOCSLNO.POC_SLNO))
                        _sqlCom.ExecuteNonQuery()

                    End If
                Next
                ' This insert runs once per original line, matched or not. It copies the row of
                ' the original indent (POC_INCSLNO, it_code) into the new indent serial and
                ' replaces only INN_QTY and INN_FREE with the re-requested values. If no such row
                ' exists, zero rows are inserted and no error is raised.
                sqlTrace = " INSERT INTO ""INDENTDETL"" (""INC_SLNO"", "
                sqlTrace += "                          ""IT_CODE"", "
                sqlTrace += "                          ""INN_QTY"", "
                sqlTrace += "                          ""IND_DATE"", "
                sqlTrace += "                          ""ST_CODE"", "
                sqlTrace += "                          ""INC_MARK"", "
                sqlTrace += "                          ""SU_CODE"", "
                sqlTrace += "                          ""INN_ORDQTY"", "
                sqlTrace += "                          ""INN_RATE"", "
                sqlTrace += "                          ""INN_STQOH"", "
                sqlTrace += "                          ""INN_PHQOH"", "
                sqlTrace += "                          ""INN_FREE"", "
                sqlTrace += "                          ""INN_SALEQTY"", "
                sqlTrace += "                          ""INC_DOCODE"", "
                sqlTrace += "                          ""INC_MHCODE"") "
                sqlTrace += "     select  ? AS INC_SLNO,"
                sqlTrace += "                          ""IT_CODE"" as ""IT_CODE"", "
                sqlTrace += "                          ? as ""INN_QTY"", "
                sqlTrace += "                          ""IND_DATE"" as ""IND_DATE"", "
                sqlTrace += "                          ""ST_CODE"" as ""ST_CODE"", "
                sqlTrace += "                          ""INC_MARK"" as ""INC_MARK"", "
                sqlTrace += "                          ""SU_CODE"" as ""SU_CODE"", "
                sqlTrace += "                          ""INN_ORDQTY"" as ""INN_ORDQTY"", "
                sqlTrace += "                          ""INN_RATE"" as ""INN_RATE"", "
                sqlTrace += "                          ""INN_STQOH"" as ""INN_STQOH"", "
                sqlTrace += "                          ""INN_PHQOH"" as ""INN_PHQOH"", "
                sqlTrace += "                          ? as ""INN_FREE"", "
                sqlTrace += "                          ""INN_SALEQTY"" as ""INN_SALEQTY"", "
                sqlTrace += "                          ""INC_DOCODE"" as ""INC_DOCODE"", "
                sqlTrace += "                          ""INC_MHCODE"" as ""INC_MHCODE"""
                sqlTrace += " from INDENTDETL  WHERE INC_SLNO = ? AND IT_CODE = ?   "
                _sqlCom.CommandText = sqlTrace
                _sqlCom.Parameters.Clear()
                ' Positional order: new serial, quantity and free, then the original indent serial
                ' and item for the WHERE.
                _sqlCom.Parameters.AddWithValue("?", SlNo.Trim)
                _sqlCom.Parameters.AddWithValue("?", If(CObj(POCSLNO1.pon_rereqqty), DBNull.Value))
                _sqlCom.Parameters.AddWithValue("?", If(CObj(POCSLNO1.pon_rereqfree), DBNull.Value))
                _sqlCom.Parameters.AddWithValue("?", If(CObj(POCSLNO1.POC_INCSLNO), DBNull.Value))
                _sqlCom.Parameters.AddWithValue("?", If(CObj(POCSLNO1.it_code), DBNull.Value))
                result = _sqlCom.ExecuteNonQuery()

            Next

            ' The commit covers the header, all PO updates, the close calls and the detail inserts
            ' together.
            _OleDbTransaction.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The rollback also undoes the header insert, so a failed call leaves no partial
            ' indent behind.
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _sqlCom.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "GRN"

    ''' <summary>
    ''' Lists approved purchase bills for one store and supplier, newest first, and returns Nothing
    ''' on error. sFilter is appended as raw SQL between the approval condition and ORDER BY, so it
    ''' must begin with AND and end with a space.
    ''' </summary>
    Public Function GRNloadPurchasebills(Optional ByVal Store As String = "", Optional ByVal supplier As String = "", Optional ByVal sFilter As String = "") As System.Data.DataTable
        Dim SQL As String = ""
        Dim dtPurchaseBills As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SQL = "SELECT puc_slno, "
            ' A four-character financial year "AABB" is shown as "AA-BB": the first two
            ' characters, a dash, then the next two.
            SQL = SQL + "  SUBSTR(puc_finyear,1,2) "
            SQL = SQL + "  ||'-' "
            SQL = SQL + "  ||SUBSTR(puc_finyear,3,4) puc_finyear, "
            SQL = SQL + "  pu_no, "
            SQL = SQL + "  puc_billno, "
            SQL = SQL + "  TO_CHAR(pud_billdate,'dd/mm/yyyy') pud_billdate, "
            ' The bill amount is the net amount plus tax; in Oracle a null in either one gives a
            ' null amount.
            SQL = SQL + "  (pun_amount + pun_tax) amount, "
            ' Type R shows Credit and C shows Cash; any other code gives null.
            SQL = SQL + "  decode(PUC_TYPE,'R','Credit','C','Cash') puc_type "
            SQL = SQL + "FROM purmast "
            SQL = SQL + "WHERE st_code=? "
            SQL = SQL + "AND su_code  =? "
            SQL = SQL + " AND PUC_APPROVAL='Y' "
            If sFilter <> "" Then
                SQL = SQL + sFilter
            End If
            SQL = SQL + "ORDER BY pud_date DESC, "
            SQL = SQL + "  puc_slno DESC"
            _OleDbCommand.CommandText = SQL
            _OleDbCommand.Parameters.Clear()
            ' Parameters bind as store, then supplier. An empty value is bound as an empty string,
            ' which Oracle treats as null, so no bills match.
            _OleDbCommand.Parameters.AddWithValue("?", If(CObj(Store), DBNull.Value))
            _OleDbCommand.Parameters.AddWithValue("?", If(CObj(supplier), DBNull.Value))

            Using rdpurchase As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtPurchaseBills.Load(rdpurchase)
            End Using
            Return dtPurchaseBills
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''<1> STR_STR_Transfer

    Public Function GetReqItems(ByVal slno As String, hocode As String) As System.Data.DataTable

        ' Reads the lines of one stock transfer with item descriptions and the transfer number.
        ' Master and detail must agree on both serial and transferred HoCode, and the method
        ' returns Nothing on error.
        Dim SQl As String = ""
        Dim dt_core As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SQl = "SELECT stocktransferdetl.SIC_SLNO,"
            SQl += " stocktransferdetl.itn_prate,"
            SQl += " stocktransferdetl.ITN_MRP,"
            SQl += " stocktransferdetl.ITD_EXPDATE,"
            SQl += " stocktransferdetl.SIN_QTY,"
            SQl += " stocktransferdetl.IT_CODE,"
            SQl += " stocktransferdetl.ITC_PURTYPE,"
            SQl += " meddesc.ITC_DESC,"
            SQl += " stocktransfer.SI_NO,"
            SQl += " stocktransferdetl.ITC_TRANSFEREDHOCODE"
            SQl += " FROM stocktransferdetl,"
            SQl += "   meddesc,"
            SQl += "   stocktransfer"
            SQl += " WHERE stocktransferdetl.IT_CODE = meddesc.IT_CODE"
            SQl += " AND stocktransferdetl.SIC_SLNO             = stocktransfer.SIC_SLNO"
            SQl += " AND stocktransferdetl.ITC_TRANSFEREDHOCODE = stocktransfer.SUC_TRANSFEREDHOCODE"
            SQl += " AND stocktransfer.SIC_SLNO                 = ?"
            SQl += " AND STOCKTRANSFER.SUC_TRANSFEREDHOCODE     = ?"
            _OleDbCommand.CommandText = SQl
            _OleDbCommand.Parameters.Clear()
            ' Parameters bind in placeholder order: serial, then hocode.
            _OleDbCommand.Parameters.AddWithValue("?", If(CObj(slno), DBNull.Value))
            _OleDbCommand.Parameters.AddWithValue("?", If(CObj(hocode), DBNull.Value))

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt_core.Load(dr)
            End Using
            Return dt_core

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The shared command and connection fields are disposed here on every path.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try


    End Function

#End Region

#Region "Mandatory Feilds"

    ''' <summary>
    ''' Returns the mandatory-field settings of module 'PS' for the session HoCode, ordered by
    ''' screen, using its own connection and command. After a failure it logs, and because Catch has
    ''' no Return, the caller gets Nothing.
    ''' </summary>
    Public Function Getdetails() As System.Data.DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Command As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim dt As New DataTable
        Dim stQuery As String = ""
        Try

            cnn.ConnectionString = ObjAppSettings.GetConnectionString()
            cnn.Open()
            Command.Connection = cnn
            stQuery = "select MDC_SCREEN,MDC_FIELDDESC,MDC_REQ,MDC_FIELD,MDC_MODULE from MANDATORYFIELDS where MDC_MODULE='PS'" & _
                      " AND MDC_MHCODE=?" & _
                      " order by MDC_SCREEN  "
            Command.CommandText = stQuery
            Command.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            Using RDPHIC As OleDbDataReader = Command.ExecuteReader
                dt.Load(RDPHIC)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            Command.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Given a field, returns MDC_REQ for that field on the 'OP NEW REGISTRATION' screen of the
    ''' session HoCode, taking the first row. With no field, the query adds no filter and
    ''' ExecuteScalar yields MDC_REQ from whichever PS row comes first. No row gives Nothing, and
    ''' any exception gives "" without logging.
    ''' </summary>
    Public Function GetdetailsforMANDT(Optional ByVal field As String = "") As String
        Dim ObjAppSettings As New AppSettings
        Dim Command As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim dt As New DataTable
        Dim stQuery As String = ""
        Dim vResult As String
        Try

            cnn.ConnectionString = ObjAppSettings.GetConnectionString()
            cnn.Open()
            Command.Connection = cnn

            stQuery = "select MDC_REQ from MANDATORYFIELDS where MDC_MODULE='PS'  "
            If field <> "" Then
                stQuery = stQuery + " AND MDC_FIELD=? and MDC_SCREEN='OP NEW REGISTRATION' AND MDC_MHCODE=? and rownum=1 "
                ' Parameters are added only together with the extra condition, so their count
                ' matches the placeholders; the order is field, then HoCode.
                Command.Parameters.AddWithValue("?", field)
                Command.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            End If

            Command.CommandText = stQuery
            vResult = Command.ExecuteScalar
            cnn.Close()
            Return vResult
        Catch ex As Exception
            Return ""
        Finally
            Command.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sets each DTO's required flag and user code on the MANDATORYFIELDS row matched by field,
    ''' module, screen and session HoCode, all in one transaction. A DTO that matches no row changes
    ''' nothing and is not reported. Returns True after commit, or False after rollback and logging.
    ''' </summary>
    Public Function Updatemandatoryfields(ByVal List As List(Of MandatoryfieldDTO)) As Boolean
        Dim Objappsettings As New AppSettings
        Dim sqlcmd As New OleDbCommand
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim updatetime As String = ""
        Try
            sqlcon.ConnectionString = Objappsettings.GetConnectionString()
            sqlcon.Open()
            sqlcmd.Connection = sqlcon
            Dim Result As Integer = 0
            sqlTrans = sqlcon.BeginTransaction
            sqlcmd.Transaction = sqlTrans
            For Each object1 As MandatoryfieldDTO In List
                Dim stname As MandatoryfieldDTO = object1
                ' Values bind in placeholder order: MDC_REQ, US_CODE, MDC_FIELD, MDC_MODULE,
                ' MDC_SCREEN, then the session HoCode.
                updatetime = "UPDATE ""MANDATORYFIELDS"" SET ""MDC_REQ"" = ?, ""US_CODE"" = ? WHERE ""MDC_FIELD"" = ? and ""MDC_MODULE"" =? and ""MDC_SCREEN"" =? AND MDC_MHCODE=? "
                sqlcmd.CommandText = updatetime
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("?", If(CObj(stname.MDC_REQ), DBNull.Value))
                sqlcmd.Parameters.AddWithValue("?", If(CObj(stname.US_CODE), DBNull.Value))
                sqlcmd.Parameters.AddWithValue("?", If(CObj(stname.MDC_FIELD), DBNull.Value))
                sqlcmd.Parameters.AddWithValue("?", If(CObj(stname.MDC_MODULE), DBNull.Value))
                sqlcmd.Parameters.AddWithValue("?", If(CObj(stname.MDC_SCREEN), DBNull.Value))
                sqlcmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
                Result = sqlcmd.ExecuteNonQuery
                stname = Nothing

            Next
            ' The commit happens only after every update has run; an empty list commits nothing
            ' and still returns True.
            sqlTrans.Commit()
            sqlcon.Close()
            Return True
        Catch ex As Exception
            ' sqlTrans is still Nothing when the failure comes before BeginTransaction, such as
            ' when opening the connection fails, so this check prevents a call on Nothing.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Objappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally

            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try
    End Function

#End Region

End Class
