' Applies a full discount to one billing category of an inpatient stay, and reads back
' package-linked quantities for one item of a stay. ApplyFullDiscount calls the Proc_Fulldiscount
' database procedure and writes a matching Applog audit row on one connection and transaction,
' then commits both together. GetPackageBillDetails picks one SQL query by its mode code and loads
' the result into a DataTable. Both methods open a fresh connection from AppSettings, bind OleDb
' parameters by position, log exceptions through SaveTextToFile, and dispose the command and
' connection in Finally.
Imports System.Data.OleDb
Imports FentaVo.Mediware.CAS.Core
Imports System.Web
Partial Public Class IpDischargeBillDAL

#Region "Full Discount"
    ''' <summary>
    ''' Returns True only when the procedure call and the audit insert both ran and were committed;
    ''' nDiscPer defaults to 100.
    ''' </summary>
    Public Function ApplyFullDiscount(ByVal sTrans As String, ByVal sIpno As String, ByVal ptno As String, ByVal mhcode As String, ByVal insslno As String, Optional ByVal nDiscPer As Double = 100.0) As Boolean
        Dim oApp As New AppSettings()
        Dim oDT As New DataTable
        Dim oCmd As New OleDbCommand
        Dim oTrans As OleDbTransaction
        Dim oConn As New OleDbConnection
        Dim isSuccess As Boolean
        Dim logMsg As String = ""
        Dim sLog As String

        Try
            oConn.ConnectionString = oApp.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' Both statements below run under this one transaction, so the audit row is stored
            ' only with the discount.
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans

            logMsg += "Begin "
            logMsg += "  Proc_Fulldiscount(?,?,?,?,?,?) ; "
            logMsg += "End;"

            ' OleDb binds "?" placeholders by position, so the six parameters added next must
            ' follow the procedure's argument order: insslno comes before mhcode here, unlike in
            ' the method signature.
            oCmd.CommandText = logMsg
            ' If(CObj(x), DBNull.Value) turns a Nothing argument into DBNull, so the provider
            ' receives a database NULL.
            oCmd.Parameters.AddWithValue("?", If(CObj(sTrans), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(sIpno), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(ptno), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(insslno), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(mhcode), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", nDiscPer)
            oCmd.ExecuteNonQuery()
            ' The procedure's parameters are cleared so the audit insert, which reuses this
            ' command, binds only its own five values.
            oCmd.Parameters.Clear()

            ' The sixteen values fill the columns in order: Apc_Docno gets the IP number,
            ' Apc_Before is NULL, Apc_Action is 'M', Apc_After gets the text chosen below, and
            ' Us_Code and Created_Us_Code both get the session user code.
            logMsg = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, " &
                    "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, " &
                    "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) " &
                    "     Values ('IP',Sysdate,?,Sysdate,'Full Discount', " &
                    "NULL, " &
                    "'M', "

            ' The category code picks the text stored in Apc_After; a code matching none of these
            ' six leaves sLog unset.
            If sTrans = "BIL" Then
                sLog = "Apply full discount to Lab and General Billing"
            End If
            If sTrans = "PBL" Then
                sLog = "Apply full discount to Pharmacy Billing"
            End If
            If sTrans = "ROM" Then
                sLog = "Apply full discount to Room Rent"
            End If
            If sTrans = "SUR" Then
                sLog = "Apply full discount to Surgery"
            End If
            If sTrans = "VST" Then
                sLog = "Apply full discount to Daily Visit"
            End If
            If sTrans = "SVR" Then
                sLog = "Apply full discount to Service"
            End If

            logMsg += "'" & sLog & "', "
            logMsg += "?, "
            logMsg += "?, "
            logMsg += "'Full Discount', "
            logMsg += "?, "
            logMsg += "?, "
            ' The machine name and OS user are those of the process running this code, and they go
            ' into the SQL as literals.
            logMsg += "'" & Environment.MachineName & "', "
            logMsg += "'" & Environment.UserName & "', "
            logMsg += "'IP') "

            oCmd.CommandText = logMsg
            oCmd.Parameters.AddWithValue("?", If(CObj(sIpno), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(ptno), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
            ' Apc_Mhcode is filled from the session's HoCode, not from the mhcode argument.
            oCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            oCmd.ExecuteNonQuery()

            ' The commit runs only after both statements have succeeded; any exception jumps to
            ' Catch first.
            oTrans.Commit()

            oConn.close()

            isSuccess = True

        Catch ex As Exception
            ' The log entry records the type, method, exception message and the request URL, which
            ' requires a current HttpContext.
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            isSuccess = False
        Finally
            ' Disposal runs on success and on failure alike.
            oCmd.Dispose()
            oConn.Dispose()

        End Try
        Return isSuccess
    End Function
#End Region


#Region "Package"
    ''' <summary>
    ''' Returns the grouped rows for one item of one IP stay, filtered by package code, or Nothing
    ''' on error. Because every query matches nvl(pk_code,'N') = ?, passing 'N' selects rows that
    ''' have no package code. Column names differ by mode, so callers must read them per mode.
    ''' </summary>
    Public Function GetPackageBillDetails(ByVal pkCode As String, ByVal ipNo As String, ByVal sMode As String, ByVal PdCode As String) As DataTable
        Dim oApp As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = oApp.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' Room rent: qty is the total of rdn_days for one room type (third parameter),
            ' counting only lines where days times amount is above zero; rows are joined to rmall
            ' on slno, IP number and occupant.
            If sMode = "ROM" Then
                sSql = " Select initcap(roomtype.rtc_desc)rtc_desc,sum(nvl(rdn_days,0))qty,rmall.pk_code   " &
                        " From disrmrentdetl,bed,roomtype,rmall " &
                        " Where disrmrentdetl.bd_code = bed.bd_code" &
                        " And rmall.rm_slno = disrmrentdetl.rm_slno  " &
                        "AND rmall.ip_no = disrmrentdetl.ip_no  " &
                        "AND rmall.rmc_occupby = disrmrentdetl.rmc_occupby  " &
                        "AND bed.rt_code = roomtype.rt_code and disrmrentdetl.ip_no = ?" &
                        "   AND ( nvl(rdn_days,0) * nvl(rdn_amount,0) ) > 0  " &
                        "AND nvl(rmall.pk_code,'N') = ? and  roomtype.rt_code = ?" &
                        "  GROUP BY initcap(roomtype.rtc_desc),rmall.pk_code,disrmrentdetl.ip_no "
            ElseIf sMode = "SVR" Then
                ' Service: qty is the total service quantity for one product code, skipping
                ' cancelled rows; this mode returns no description column, and loose is always 0.
                sSql = "Select sum(nvl(patservice.svn_qty,0)) qty, sum(0) loose, patservice.pk_code From patservice " &
                       "Where  patservice.ip_no = ? And patservice.svc_cancel IS NULL AND nvl(patservice.pk_code,'N') =  " &
                       "? and patservice.pd_code =? " &
                       "GROUP BY patservice.pk_code "
            ElseIf sMode = "VST" Then
                ' Visit: qty counts non-cancelled visits of one visit type, with sum(1) adding one
                ' per row.
                sSql = "Select visitype.vsc_desc pdc_desc,sum(1) qty,patvisit.pk_code From patvisit,visitype " &
                       "Where patvisit.ip_no = ? " &
                       "AND ( patvisit.vsc_cancel IS NULL ) " &
                       "AND visitype.vs_code = patvisit.vs_code " &
                       "And nvl(patvisit.pk_code,'N') = ? and patvisit.vs_code=? " &
                       "GROUP BY vsc_desc,patvisit.pk_code "
            ElseIf sMode = "BIL" Then
                ' Lab and general billing: sums pdn_qty for one product code over bills whose
                ' bmc_cancel is NULL or 'N'.
                sSql = "Select initcap(prodescription.pdc_desc) pdc_desc,sum(nvl(billdetl.pdn_qty,0)) qty," &
                        "sum(0) loose, billdetl.pk_code " &
                        " From billdetl,prodescription,billmast " &
                        " Where billmast.bmc_slno = billdetl.bmc_slno" &
                        " and billdetl.pd_code = prodescription.pd_code " &
                        " AND billmast.ip_no = ?" &
                        " AND nvl(billmast.bmc_cancel,'N') = 'N' " &
                        " AND nvl(billdetl.pk_code,'N') = ? and billdetl.pd_code =? " &
                        "GROUP BY initcap(prodescription.pdc_desc), billdetl.pk_code "
            ElseIf sMode = "PHB" Then
                ' Pharmacy: loose converts loose units to whole packs for breakable items only,
                ' treating a NULL or zero break quantity as 1. For example, bdn_loose 5 with a
                ' break quantity of 10 gives 0.5, a non-breakable item gives 0, and actloose keeps
                ' the raw loose total.
                sSql = "Select initcap(meddesc.itc_desc) pdc_desc, sum(nvl(bdn_qty,0)) qty, " &
                    "sum(DECODE(nvl(pbc_itc_breakable,'N'),'N',0,nvl(bdn_loose,0) / DECODE(nvl(pbn_itn_breakqty,1),0,1,nvl(pbn_itn_breakqty,1) ) )) loose, " &
                    " sum(nvl(bdn_loose,0)) actloose,pbilldetl.pk_code " &
                    " From pbillmast,pbilldetl,meddesc " &
                    " Where pbillmast.bmc_slno = pbilldetl.bmc_slno" &
                    " And pbilldetl.it_code = meddesc.it_code " &
                    " AND pbillmast.ip_no =? AND nvl(pbillmast.bmc_cancel,'N') = 'N' AND nvl(pbilldetl.pk_code,'N') = " &
                    "? and pbilldetl.it_code = ? " &
                    "GROUP BY initcap(meddesc.itc_desc),pbilldetl.pk_code "
            ElseIf sMode = "SUR" Then
                ' Surgery: qty counts non-cancelled surgeries with one surgery code, and the
                ' description is returned as pcc_desc.
                sSql = "Select surmast.src_desc pcc_desc,sum(1) qty, 0 loose,patsurgery.pk_code " &
                        " From patsurgery,surmast " &
                        " Where patsurgery.sr_code = surmast.sr_code" &
                        " And nvl(patsurgery.src_cancel,'N') = 'N' " &
                        " and patsurgery.ip_no = ?" &
                        " and nvl(patsurgery.pk_code,'N') = ?  and patsurgery.sr_code=?" &
                        " GROUP BY surmast.src_desc,patsurgery.pk_code "

            End If

            oCmd.CommandText = sSql
            ' Every mode's query takes the same three placeholders in this order: IP number,
            ' package code, then the item code for that mode.
            oCmd.Parameters.AddWithValue("?", If(CObj(ipNo), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(pkCode), DBNull.Value))
            oCmd.Parameters.AddWithValue("?", If(CObj(PdCode), DBNull.Value))
            ' Load copies all rows before the connection is closed, so the returned table does not
            ' depend on the reader.
            Using RsD As OleDbDataReader = oCmd.ExecuteReader
                oDT.Load(RsD)
            End Using
            oConn.Close()

            Return oDT

        Catch ex As Exception
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure, while a query that matches no rows returns an empty table.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()

        End Try
    End Function
#End Region

End Class
