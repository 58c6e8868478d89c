' Stock adjustments, a dashboard query and consumption cancellation for outlets, each on its own
' OleDb connection built from AppSettings and disposed in Finally. SaveOutletStockAdj handles each
' adjustment row in one transaction: it reads the current stock and item data, copies them onto
' the row, takes a new serial from gen_pham_stkadj and inserts one STKADJPH record.
' GetTop10ItemsForDashboard lists the ten largest request quantities of the last 30 days.
' DeleteConsumption marks a consumption master and its details as cancelled in one transaction.
' Outlet, head-office and user codes come from the ASP.NET session, and a head-office filter is
' added only when GetHospitalSettings().CentralHospital is set.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IndentDAL

    ''' <summary>
    ''' Has no As clause, so it returns Object: Boolean True after every row is committed, or the
    ''' exception message as a String after logging and rollback; callers must test the type. It
    ''' reads HttpContext.Current.Session, so it needs a live web request. An empty stockAdj list
    ''' commits nothing and still returns True.
    ''' </summary>
    Public Function SaveOutletStockAdj(ByVal _StockDj As StockAdjustmentDto)

        Dim Appset As New AppSettings
        Dim dtTemp As New DataTable
        Dim ClsDbfunctions As New ClassDbFunctions
        Dim OleDbConnection As New OleDbConnection

        Dim intRtn As Integer
        Dim oledbcommand As New OleDbCommand
        Dim qoh As Integer
        Dim ibalqty As Integer
        Dim rqty As Integer
        Dim strBreakable As Integer = 0
        ' Reset to "N" for every row; only the new-item branch sets it from ITC_MULTIUSE, where it
        ' decides whether the stored purchase rate is zeroed.
        Dim strMulti As String = "N"
        Dim Transaction As OleDbTransaction
        Try
            OleDbConnection.ConnectionString = Appset.GetConnectionString
            OleDbConnection.Open()
            oledbcommand.Connection() = OleDbConnection

            ' One transaction covers every row, so a failure on any row also undoes the inserts
            ' already made for earlier rows.
            Transaction = OleDbConnection.BeginTransaction()
            oledbcommand.Transaction = Transaction


            Dim iQry As String = ""
            For Each _item In _StockDj.stockAdj

                With _item
                    ' dtTemp is shared across rows and cleared here, so Rows(0) below always
                    ' belongs to the current item.
                    dtTemp.Clear()
                    strMulti = "N"
                    ' Any ItcNew other than "N" refers to an existing batch, located by item,
                    ' batch, document number, document type, line serial and outlet; "N" rows are
                    ' looked up only by item and outlet.
                    If _item.ItcNew <> "N" Then
                        oledbcommand.Parameters.Clear()
                        ' NVL and DECODE turn a null or zero strip, pack or break quantity into 1,
                        ' so the multiplications below never use 0; missing rates and MRPs become
                        ' 0.
                        iQry = " SELECT  PHAMEDSTOCK.ITN_QTY ITN_QTY,PHAMEDSTOCK.ITN_LOOSE ITN_LOOSE,PHAMEDDETL.ITN_QOH ITN_QOH,PHAMEDDETL.ITN_LOSSE ITN_LOSSE,NVL(PHAMEDSTOCK.ITN_ORIGINALMRP,0)  ITN_ORIGINALMRP,  "
                        iQry = iQry + "  NVL(PHAMEDSTOCK.ITN_PRATE,0) ITN_PRATE,NVL(PHAMEDSTOCK.ITN_MRP,0) ITN_MRP,DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,1),0,1,NVL(PHAMEDSTOCK.ITN_STRIP,1)) ITN_STRIP, "
                        iQry = iQry + "  DECODE(NVL(PHAMEDSTOCK.ITN_PACK,1),0,1,NVL(PHAMEDSTOCK.ITN_PACK,1)) ITN_PACK,NVL(PHAMEDSTOCK.ITC_MRPTYPE,'N') ITC_MRPTYPE,NVL(PHAMEDSTOCK.ITC_PURTYPE,'N') ITC_PURTYPE, "
                        iQry = iQry + "  INITCAP(MEDDESC.ITC_DESC) ITC_DESC,NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ITN_BREAKQTY "
                        iQry = iQry & "  FROM  PHAMEDSTOCK,PHAMEDDETL,MEDDESC WHERE  PHAMEDSTOCK.IT_CODE = ?   "
                        iQry = iQry + "  AND PHAMEDSTOCK.ITC_BATCHNO = ?   AND PHAMEDSTOCK.ITC_DOCNO = ?      "
                        iQry = iQry + "  AND PHAMEDSTOCK.ITC_DOCTYPE = ? AND PHAMEDSTOCK.ITC_SLNO  = ?   "
                        iQry = iQry + "  AND PHAMEDSTOCK.OU_CODE= ?  "
                        iQry = iQry + "  AND PHAMEDSTOCK.IT_CODE =PHAMEDDETL.IT_CODE "
                        iQry = iQry + "  AND PHAMEDSTOCK.OU_CODE =PHAMEDDETL.OU_CODE "
                        iQry = iQry & "  AND MEDDESC.IT_CODE=PHAMEDSTOCK.IT_CODE "
                        ' OleDb binds ? placeholders by position, so these values must be added in
                        ' the same order the ? marks appear; If(CObj(x), DBNull.Value) sends
                        ' DBNull when a value is Nothing.
                        oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItemCode), DBNull.Value))
                        oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Batch), DBNull.Value))
                        oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Docno), DBNull.Value))
                        oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Doctype), DBNull.Value))
                        oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItcSlno), DBNull.Value))
                        oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), DBNull.Value))

                        oledbcommand.CommandText = iQry


                        Using odrRdr As OleDbDataReader = oledbcommand.ExecuteReader

                            dtTemp.Load(odrRdr)
                        End Using
                        ' Only the first row of the join is used; no row throws, which rolls back
                        ' the whole save.
                        If dtTemp.Rows.Count > 0 Then
                            qoh = Val(dtTemp.Rows(0).Item("ITN_QTY"))
                            rqty = Val(dtTemp.Rows(0).Item("ITN_LOOSE"))
                            _item.ITNQOH = Val(dtTemp.Rows(0).Item("ITN_QOH"))
                            _item.ITNLQOH = Val(dtTemp.Rows(0).Item("ITN_LOSSE"))
                            _item.Breakable = dtTemp.Rows(0).Item("ITC_BREAKABLE")
                            _item.BreakQty = Val(dtTemp.Rows(0).Item("ITN_BREAKQTY"))
                            _item.OrgMRP = Val(dtTemp.Rows(0).Item("ITN_ORIGINALMRP"))
                            _item.ItemMrp = Val(dtTemp.Rows(0).Item("ITN_MRP"))
                            _item.PurRate = Val(dtTemp.Rows(0).Item("ITN_PRATE"))
                            _item.ItnPack = dtTemp.Rows(0).Item("ITN_PACK")
                            _item.ItnStrip = dtTemp.Rows(0).Item("ITN_STRIP")
                            _item.MrpType = dtTemp.Rows(0).Item("ITC_MRPTYPE")
                            _item.Purtype = dtTemp.Rows(0).Item("ITC_PURTYPE")
                        Else
                            Throw New Exception("Stock Not Found ")
                        End If
                        ' Converts stock to loose units: with ITN_QTY 3, ITN_LOOSE 4 and BreakQty
                        ' 10, rqty = 3*10+4 = 34; with PhyQty 2 and RemLooseQty 5, ibalqty = 25,
                        ' so strBreakable = 9.
                        rqty = Val(qoh) * Val(_item.BreakQty) + rqty
                        ibalqty = Val(_item.PhyQty) * Val(_item.BreakQty) + _item.RemLooseQty
                        strBreakable = rqty - ibalqty
                        ' Only rows of type "S" are checked against available stock; the message
                        ' reports the item description, batch and both on-hand figures read above.
                        If _item.ItcType = "S" And ibalqty > rqty Then
                            Throw New Exception("Stock Not Found for the Item : " & dtTemp.Rows(0).Item("ITC_DESC") & " Batch : " & _item.Batch & " QOH : " & Val(dtTemp.Rows(0).Item("ITN_QOH")) & " Loose QOH : " & Val(dtTemp.Rows(0).Item("ITN_LOSSE")))
                        End If
                    Else
                        oledbcommand.Parameters.Clear()
                        ' The new-item branch reads strip, pack and break data from MEDDESC
                        ' instead of a stock row; it does not assign rate, MRP or type fields, so
                        ' those keep the values the caller passed in.
                        iQry = " SELECT  PHAMEDDETL.ITN_QOH ITN_QOH,PHAMEDDETL.ITN_LOSSE ITN_LOSSE,DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP,DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK, "
                        iQry = iQry + "  MEDDESC.ITC_DESC,NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ITN_BREAKQTY,NVL(MEDDESC.ITC_MRPTYPE,'N') ITC_MRPTYPE,NVL(MEDDESC.ITC_PURTYPE,'N') ITC_PURTYPE, "
                        iQry = iQry + "  nvl(MEDDESC.ITC_MULTIUSE,'N') ITC_MULTIUSE "
                        iQry = iQry & "  FROM  PHAMEDDETL,MEDDESC WHERE  PHAMEDDETL.IT_CODE = ?   "
                        iQry = iQry + "  AND PHAMEDDETL.OU_CODE= ?  "
                        iQry = iQry & "  AND MEDDESC.IT_CODE=PHAMEDDETL.IT_CODE "
                        oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItemCode), DBNull.Value))
                        oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), DBNull.Value))
                        oledbcommand.CommandText() = iQry
                        Using odrRdr As OleDbDataReader = oledbcommand.ExecuteReader

                            dtTemp.Load(odrRdr)
                        End Using
                        If dtTemp.Rows.Count > 0 Then
                            _item.ITNQOH = Val(dtTemp.Rows(0).Item("ITN_QOH"))
                            _item.ITNLQOH = Val(dtTemp.Rows(0).Item("ITN_LOSSE"))
                            _item.Breakable = dtTemp.Rows(0).Item("ITC_BREAKABLE")
                            _item.BreakQty = Val(dtTemp.Rows(0).Item("ITN_BREAKQTY"))
                            _item.ItnPack = dtTemp.Rows(0).Item("ITN_PACK")
                            _item.ItnStrip = dtTemp.Rows(0).Item("ITN_STRIP")
                            strMulti = dtTemp.Rows(0).Item("ITC_MULTIUSE")
                        Else
                            Throw New Exception(" Stock Not Found ")
                        End If
                        ' Forces type "E" for new-item rows, so they skip the "S" stock check and
                        ' become candidates for the multi-use rate rule below.
                        _item.ItcType = "E"

                    End If
                    oledbcommand.Parameters.Clear()
                    ' The serial generator gets the current year as a text literal, plus the
                    ' session head-office code as a parameter when running as a central hospital.
                    If GetHospitalSettings().CentralHospital Then
                        iQry = "select   gen_pham_stkadj ('" & Date.Now.Year & "', ?) slno from dual "
                        oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("Hocode"), DBNull.Value))
                    Else
                        iQry = "select   gen_pham_stkadj ('" & Date.Now.Year & "') slno from dual "
                    End If

                    oledbcommand.CommandText = iQry
                    ' ExecuteScalar takes the slno column of the one row from dual; it becomes
                    ' ST_SLNO of the inserted record.
                    _item.Slno = oledbcommand.ExecuteScalar
                    ' A new item has no source document, so its generated serial also serves as
                    ' its document number.
                    If _item.ItcNew = "N" Then
                        _item.Docno = _item.Slno
                    End If

                    ' For multi-use new items the real rate moves to ACTPRATE and ITN_PRATE is
                    ' stored as 0: PurRate 12.5 gives STN_ACTPRATE 12.5 and ITN_PRATE 0. Otherwise
                    ' both columns get the same rate.
                    If _item.ItcType = "E" AndAlso strMulti = "Y" Then
                        _item.ACTPRATE = _item.PurRate
                        _item.PurRate = 0
                    Else
                        _item.ACTPRATE = _item.PurRate
                    End If

                    oledbcommand.Parameters.Clear()
                    ' The VALUES text mixes ? placeholders with numbers inserted as literal text;
                    ' each fragment adds its parameters right after it, keeping positions aligned
                    ' with the column list.
                    iQry = "  INSERT INTO STKADJPH (ST_SLNO,STD_DATE, OU_CODE, "
                    iQry = iQry + "  SU_CODE,IT_CODE,ITC_TYPE,ITC_DOCNO, "
                    iQry = iQry + "  ITC_DOCTYPE, ITC_SLNO,ITC_BATCHNO,  "
                    iQry = iQry + "  ITD_DOCDT, "
                    iQry = iQry + "  ITD_EXPDATE, "
                    iQry = iQry + "  ITC_NEW, ITN_QTY,ITN_LOOSE, "
                    iQry = iQry + "  ITC_PURTYPE,ITN_PRATE,ITC_MRPTYPE,ITN_MRP,ITN_STRIP,ITN_PACK,TX_CODE,US_CODE, "
                    iQry = iQry + "  STC_DESC,STC_CANCEL,PDN_BARCODE,ITN_QOH,ITN_LQOH, "
                    iQry = iQry + "  ITN_BCQOH,ITN_BCLQOH,STD_CANDATE,ITN_ORIGINALMRP,STC_ITC_BREAKABLE,STN_ITN_BREAKQTY, "
                    iQry = iQry + "  STC_MHCODE,STK_STCODE,STN_ACTPRATE) "
                    iQry = iQry + "  values "
                    iQry = iQry + " (?  , sysdate ,  ? ,  "
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Slno), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), DBNull.Value))
                    iQry = iQry + "  ? ,  ? ,  ?  ,  ?  ,  "
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.SuppCode), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItemCode), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItcType), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Docno), DBNull.Value))
                    iQry = iQry + "  ? , ? ,?, "
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Doctype), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItcSlno), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Batch), DBNull.Value))
                    ' Dates go in as dd/MM/yyyy strings and are parsed by to_date, so the format
                    ' given to GetDateString must stay the same as the SQL mask.
                    iQry = iQry & "to_date(?,'dd/MM/yyyy'),"
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(ClsDbfunctions.GetDateString(_item.Docdt, "dd/MM/yyyy")), DBNull.Value))
                    iQry = iQry & "to_date(?,'dd/MM/yyyy'),"
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(ClsDbfunctions.GetDateString(_item.ExpiryDate, "dd/MM/yyyy")), DBNull.Value))
                    ' PhyQty and LooseQty are inserted as literals from their string form, not as
                    ' parameters.
                    iQry = iQry + " ?," & _item.PhyQty & "," & _item.LooseQty & ","
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.ItcNew), DBNull.Value))
                    iQry = iQry + " ?," & _item.PurRate & ",?," & _item.ItemMrp & "," & _item.ItnStrip & ","
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Purtype), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.MrpType), DBNull.Value))
                    iQry = iQry + " " & _item.ItnPack & " , ? ,?, "
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.TxCode), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
                    ' STC_CANCEL and PDN_BARCODE are written as Null, between the description and
                    ' the stock figures captured earlier.
                    iQry = iQry + " ?,Null,Null," & _item.ITNQOH & "," & _item.ITNLQOH & ","
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.StcDesc), DBNull.Value))
                    ' ITN_BCQOH, ITN_BCLQOH and STD_CANDATE are written as Null before the
                    ' original MRP, breakable flag and break quantity.
                    iQry = iQry + " Null,Null,Null," & _item.OrgMRP & ",?," & _item.BreakQty & " ,  "
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.Breakable), DBNull.Value))
                    iQry = iQry + " ? ,  ?," & _item.ACTPRATE & "  )"
                    oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
                    oledbcommand.Parameters.AddWithValue("?", If(CObj(_item.StoreCode), DBNull.Value))


                    oledbcommand.CommandText() = iQry
                    oledbcommand.ExecuteNonQuery()

                End With

            Next

            ' Reached only after every row has been read, numbered and inserted.
            Transaction.Commit()

            Return True

        Catch ex As Exception

            ' Logs the class and method names, the message and the request URL; this also needs
            ' HttpContext.Current.
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Transaction is Nothing when opening the connection or beginning the transaction
            ' failed, so rollback is attempted only once one exists.
            If Transaction IsNot Nothing Then
                If Transaction IsNot Nothing Then Transaction.Rollback()
            End If
            Return ex.Message
        Finally
            ' Runs on success and failure alike, releasing the command and connection.
            oledbcommand.Dispose()
            OleDbConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns a DataTable with ITEMALIAS, ITEMS and SRN_QTY, or Nothing after logging an error.
    ''' CompType "ST" limits requests to SRC_REQTO 'S', "PH" to 'P', and any other value applies no
    ''' destination filter.
    ''' </summary>
    Public Function GetTop10ItemsForDashboard(ByVal OuCode As String, CompType As String) As DataTable
        Dim Appset As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim oledbcommand As New OleDbCommand
        Dim dtGrn, dttemp As New DataTable
        Dim sqlstring As String = ""
        Try
            OleDbConnection.ConnectionString = Appset.GetConnectionString
            OleDbConnection.Open()
            oledbcommand.Connection() = OleDbConnection

            sqlstring = "SELECT "
            ' Scalar subqueries fetch the alias and description from MEDDESC for each item code
            ' the inner query returns.
            sqlstring += "(SELECT ITC_ALIAS FROM MEDDESC WHERE IT_CODE=IT_CODES"
            sqlstring += ") ITEMALIAS ,"
            sqlstring += "  (SELECT ITC_DESC FROM MEDDESC WHERE IT_CODE=IT_CODES "
            sqlstring += "  ) ITEMS , "
            sqlstring += "  SRN_QTY "
            sqlstring += "FROM "
            ' The inner query sorts detail lines by quantity, and ROWNUM is applied outside it, so
            ' the ten largest lines are kept. Lines are not summed per item, so one item may
            ' appear more than once.
            sqlstring += "  (SELECT STRMEDDETL.IT_CODE IT_CODES, "
            sqlstring += "    STRMEDDETL.SRN_QTY "
            sqlstring += "  FROM STRMEDMAST, "
            sqlstring += "    STRMEDDETL , "
            sqlstring += "    OUTLET "
            sqlstring += "  WHERE STRMEDMAST.OU_CODE             = OUTLET.OU_CODE "
            sqlstring += "  AND STRMEDMAST.SRC_SLNO                 =STRMEDDETL.SRC_SLNO "
            sqlstring += "  AND STRMEDMAST.OU_CODE               =? "
            ' The outlet parameter is added first and the head-office one second, matching the
            ' order of their ? marks.
            oledbcommand.Parameters.AddWithValue("?", If(CObj(OuCode), DBNull.Value))

            If GetHospitalSettings().CentralHospital Then
                sqlstring += "  AND STRMEDMAST.SRC_MHCODE            =  ?"
                oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            End If
            sqlstring += "  AND NVL (STRMEDMAST.SRC_CANCEL, 'N') = 'N' "
            ' The window runs from midnight 30 days ago to 23:59:59 today; run on the 31st of a
            ' month, it starts on the 1st at 00:00.
            sqlstring += "  AND STRMEDMAST.SRD_DATE     >= to_date(to_char(SYSDATE - 30,'DD/MM/YYYY')|| '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sqlstring += "  AND STRMEDMAST.SRD_DATE     <= to_date(to_char(SYSDATE,'DD/MM/YYYY')|| '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Select Case CompType
                Case Is = "ST"
                    sqlstring += "  AND STRMEDMAST.SRC_REQTO             = 'S' "
                Case Is = "PH"
                    sqlstring += "  AND STRMEDMAST.SRC_REQTO             = 'P' "
            End Select
            ' Only requests without a requesting store code are counted.
            sqlstring += "  AND STRMEDMAST.SRC_REQSTCODE        IS NULL "
            sqlstring += "  ORDER BY SRN_QTY DESC) "
            sqlstring += "WHERE ROWNUM <= 10"
            oledbcommand.CommandText = sqlstring
            Using odrRdr As OleDbDataReader = oledbcommand.ExecuteReader

                dtGrn.Load(odrRdr)

            End Using
            OleDbConnection.Close()

            Return dtGrn
        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The generated SQL is logged too, because its clauses depend on the settings and
            ' CompType.
            Appset.SaveTextToFile(sqlstring, Nothing, "", "")
            Return Nothing
        Finally
            oledbcommand.Dispose()
            OleDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Cancels rather than deletes: it sets DEC_CANCEL and DCC_CANCEL to 'Y' for one serial in the
    ''' session outlet. It returns True on success or the exception message as a String.
    ''' </summary>
    Public Function DeleteConsumption(ByVal decSlno As String)
        Dim Appset As New AppSettings
        Dim dtTemp As New DataTable
        Dim OleDbConnection As New OleDbConnection
        Dim _substdt As New SettingsDAL
        Dim mhquery As String = ""
        Dim oledbcommand As New OleDbCommand
        Dim updateqoh As Double = 0.0
        Dim updateLqoh As Double = 0.0

        Dim intRtn As Integer
        Dim CentralHospital As Boolean
        Dim Transaction As OleDbTransaction

        Try
            ' Read once, so both updates apply the same head-office filter.
            CentralHospital = GetHospitalSettings().CentralHospital

            OleDbConnection.ConnectionString = Appset.GetConnectionString
            OleDbConnection.Open()
            oledbcommand.Connection() = OleDbConnection

            Transaction = OleDbConnection.BeginTransaction()
            oledbcommand.Transaction = Transaction

            oledbcommand.Parameters.Clear()
            mhquery = "UPDATE  DEPTCONSUMPTIONMAST "
            mhquery += "SET DEC_CANCEL   ='Y' "
            ' The outlet and serial parameters are added before the optional head-office clause,
            ' whose parameter comes last to match its position.
            mhquery = mhquery + "WHERE  ou_code =?  and DEC_SLNO=? "
            oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), DBNull.Value))
            oledbcommand.Parameters.AddWithValue("?", If(CObj(decSlno), DBNull.Value))
            If CentralHospital Then
                mhquery = mhquery + "and DEC_MHCODE=?  "
                oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            End If
            oledbcommand.CommandText = mhquery
            intRtn = oledbcommand.ExecuteNonQuery
            ' Zero rows means no consumption matches this outlet, serial and head office; throwing
            ' here stops the commit.
            If intRtn = 0 Then

                Throw New Exception("DEPTCONSUMPTIONMAST NOT updated")

            End If
            oledbcommand.Parameters.Clear()
            mhquery = "UPDATE  DEPTCONSUMPTIONDETL "
            mhquery += "SET  DCC_CANCEL ='Y' "

            ' The detail table's head-office column is DTC_MHCODE, unlike DEC_MHCODE on the
            ' master.
            mhquery = mhquery + "WHERE  ou_code =?  and DEC_SLNO=? "
            oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), DBNull.Value))
            oledbcommand.Parameters.AddWithValue("?", If(CObj(decSlno), DBNull.Value))
            If CentralHospital Then
                mhquery = mhquery + "and DTC_MHCODE=?  "
                oledbcommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            End If
            oledbcommand.CommandText = mhquery
            intRtn = oledbcommand.ExecuteNonQuery
            ' A master with no detail rows also ends here, so both tables must match for the
            ' cancel to commit.
            If intRtn = 0 Then

                Throw New Exception("DEPTCONSUMPTIONDETL NOT updated")

            End If

            ' Committed only after both updates have changed at least one row each.
            Transaction.Commit()
            OleDbConnection.Close()

            Return True

        Catch ex As Exception
            ' Logs the failure and returns its message text as the result.
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return ex.Message
        Finally
            oledbcommand.Dispose()
            OleDbConnection.Dispose()

        End Try
    End Function
End Class
