' Reads and cancels store-return records through OleDb, using Oracle SQL functions such as NVL,
' DECODE, TO_DATE and SYSDATE. Each method opens its own connection from AppSettings, builds the
' SQL by appending clauses, binds positional ? parameters in clause order, and disposes the
' command and connection in Finally. The methods share no fields; the outlet, hospital and user
' values come from the web session (IndentOutletCode, HoCode, UserCode). getItemIssue finds issued
' batches of an item that still have quantity left, GetStoreReturnList and GetReturnItemList read
' return headers and the lines of one return, CheckForStoreRet tests whether any line of a return
' is marked, and CancelReturnRequest cancels a return's lines and header in one transaction. On
' any exception the error is logged and the method returns Nothing or False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class IndentDAL
   
    ''' <summary>
    ''' Returns the issue lines of one item in the session outlet that still hold quantity after
    ''' returns, newest first, or Nothing after logging an error. dType "D", "M" or "Y" limits the
    ''' rows to the last days, months or years counted back from now; any other value, including the
    ''' default "", adds no date limit.
    ''' </summary>
    Public Function getItemIssue(ByVal itCode As String, Optional ByVal dType As String = "", Optional ByVal days As Integer = 0) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Command As New OleDbCommand
        Dim _Connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection
            ' LBLSLNO numbers the rows by issue date and then issue number, both descending, so
            ' the latest issue gets 1.
            sqlQuery = " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY SID_DATE DESC, SI_NO DESC) LBLSLNO, "
            sqlQuery = sqlQuery + "SIC_SLNO,SI_NO,SID_DATE,ITC_BATCHNO,ITD_EXPDATE,SISMEDDETL.ITN_PRATE,SISMEDDETL.ITN_MRP, "
            ' SIN_QTY is returned as the net quantity, with null issued or returned amounts
            ' counted as 0; for example 10 issued and 4 returned gives 6.
            sqlQuery = sqlQuery + "(NVL (SIN_QTY, 0) - NVL (SIN_RETQTY, 0)) SIN_QTY,ITC_DOCTYPE, ITC_DOCNO,ITC_SLNO, "
            ' AMOUNT is a per-unit rate. Purchase type 'N' keeps ITN_PRATE, type 'B' divides it by
            ' pack and then by strip, and any other type divides it by strip only. A pack or strip
            ' of 0 or null counts as 1. For example, a rate of 120 with pack 10 and strip 2 gives
            ' 6 for 'B' and 60 for other types.
            sqlQuery = sqlQuery + "DECODE (SISMEDDETL.ITC_PURTYPE, 'N', SISMEDDETL.ITN_PRATE,'B', SISMEDDETL.ITN_PRATE "
            sqlQuery = sqlQuery + "/ (DECODE (SISMEDDETL.ITN_PACK,0, 1,NVL (SISMEDDETL.ITN_PACK, 1))) "
            sqlQuery = sqlQuery + "/ (DECODE (SISMEDDETL.ITN_STRIP,0, 1,NVL (SISMEDDETL.ITN_STRIP, 1))), "
            sqlQuery = sqlQuery + "SISMEDDETL.ITN_PRATE/ (DECODE (SISMEDDETL.ITN_STRIP,0, 1,NVL (SISMEDDETL.ITN_STRIP, 1))))  AS AMOUNT, "
            ' A null batch-required flag reads as 'Y'. CSSD counts the RECALLEDKITS rows that
            ' match this line on item, batch, document number, document type and serial number, so
            ' it is 0 when none match.
            sqlQuery = sqlQuery + "SISMEDDETL.IT_CODE,MEDDESC.ITC_DESC MedDesc,MEDDESC.ITC_ALIAS MedAlias, " & _
                   " NVL(medcategory.mcc_batchrqd,'Y') mcc_batchrqd, " & _
                   " (SELECT NVL(COUNT(*),0) FROM RECALLEDKITS " & _
                   "  WHERE IT_CODE=SISMEDDETL.IT_CODE " & _
                   "  AND ITC_BATCHNO=SISMEDDETL.ITC_BATCHNO " & _
                   "  AND ITC_DOCNO=SISMEDDETL.ITC_DOCNO " & _
                   "  AND ITC_DOCTYPE=SISMEDDETL.ITC_DOCTYPE " & _
                   "  AND ITC_SLNO=SISMEDDETL.ITC_SLNO  ) CSSD "


            sqlQuery = sqlQuery + "  FROM SISMEDDETL,MEDDESC,medcategory "
            sqlQuery = sqlQuery + " WHERE SISMEDDETL.OU_CODE = ? AND SISMEDDETL.IT_CODE = ? "
            ' OleDb binds ? markers by position, not by name, so these values must be added in the
            ' same order as their markers in the SQL. The outlet comes first, then the item code,
            ' then the optional hospital code.
            _Command.Parameters.AddWithValue("OU_CODE", Convert.ToString(System.Web.HttpContext.Current.Session("IndentOutletCode")))
            _Command.Parameters.AddWithValue("IT_CODE", itCode.Trim.ToString)
            sqlQuery = sqlQuery + "AND  SISMEDDETL.IT_CODE=MEDDESC.IT_CODE "

            ' When central-hospital mode is on, rows are also limited to the hospital code in the
            ' session, and its parameter follows the item code.
            If GetHospitalSettings.CentralHospital = True Then
                sqlQuery = sqlQuery + " AND SISMEDDETL.SIC_MHCODE=?  "
                _Command.Parameters.AddWithValue("SIC_MHCODE", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            If Not IsNothing(dType) And Not IsNothing(days) Then
                If dType = "D" Then
                    ' The cutoff date is built from the current date and put into the SQL text as
                    ' dd/MM/yyyy, so it adds no parameter and does not move the positions of the ?
                    ' markers.
                    sqlQuery = sqlQuery + "AND SID_DATE >=   TO_DATE ('" + Date.Now.AddDays(-days).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh24:mi:ss') "
                ElseIf dType = "M" Then
                    sqlQuery = sqlQuery + "AND SID_DATE >=   TO_DATE ('" + Date.Now.AddMonths(-days).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh24:mi:ss') "
                ElseIf dType = "Y" Then
                    sqlQuery = sqlQuery + "AND SID_DATE >=   TO_DATE ('" + Date.Now.AddYears(-days).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            ' Only lines with quantity still unreturned, not cancelled (a null cancel flag counts
            ' as 'N') and marked 'Y' are kept.
            sqlQuery = sqlQuery + "AND (SISMEDDETL.SIN_QTY-NVL(SISMEDDETL.SIN_RETQTY, 0)) > 0 "
            sqlQuery = sqlQuery + "AND NVL(SIC_CANCEL,'N')='N' "
            sqlQuery = sqlQuery + "AND SIC_MARK = 'Y'  "
            ' This join to medcategory sits at the end of the WHERE clause because the
            ' batch-required flag in the select list depends on it.
            sqlQuery = sqlQuery + "AND MEDDESC.MC_CODE = medcategory.MC_CODE "

            _Command.CommandText = sqlQuery
            Using reader As OleDbDataReader = _Command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table when the query fails, and they must
            ' tell the two cases apart.
            Return Nothing
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists return headers joined to store, outlet and user, with the highest SMC_SLNO first. The
    ''' DTO narrows the list and frmPrint turns the date range on. The result is Nothing if the
    ''' query fails, and this also happens when a DTO string field is Nothing, because Trim on it
    ''' throws and the Catch handles it.
    ''' </summary>
    Public Function GetStoreReturnList(Optional ByVal _storeRetDto As StoreNewReturnDto = Nothing, Optional ByVal frmPrint As Boolean = True) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Command As New OleDbCommand
        Dim _Connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection
            sqlQuery = "  SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY SMC_SLNO DESC) RowSlno, "
            sqlQuery = sqlQuery + "SM_NO SrNo,SMC_SLNO StoreReqSlno,SMD_DATE ReqDate, "
            sqlQuery = sqlQuery + "SMC_RETURBY, INITCAP (PSC_DESC) PSC_DESC,INITCAP(OUTLET.OUC_DESC) OUTLETNAME, "
            sqlQuery = sqlQuery + " STORERETMAST.ST_CODE StoreCode,"
            sqlQuery = sqlQuery + " INITCAP(PSTPARAM.PSC_DESC) StoreDesc, "
            sqlQuery = sqlQuery + " INITCAP(STORERETMAST.US_CODE) UserCode,"
            sqlQuery = sqlQuery + " INITCAP(STORERETMAST.SMC_RETURBY) ReqUser,NVL(STORERETMAST.SMC_CANCEL,'N')  SMC_CANCEL,STORERETMAST.SMC_ENTREMARKS "
            sqlQuery = sqlQuery + " FROM STORERETMAST,PSTPARAM,OUTLET,USERS "
            sqlQuery = sqlQuery + " WHERE STORERETMAST.ST_CODE = PSTPARAM.ST_CODE "
            sqlQuery = sqlQuery + " AND STORERETMAST.OU_CODE=OUTLET.OU_CODE "
            sqlQuery = sqlQuery + " AND STORERETMAST.US_CODE=USERS.US_CODE "

            ' With no DTO given, none of the DTO filters below are applied.
            If _storeRetDto IsNot Nothing Then
                ' Each filter is added only when its trimmed DTO value is non-empty, and its
                ' parameter is added at the same moment, so the parameter order always matches the
                ' ? markers.
                If _storeRetDto.outletCode.Trim().Length > 0 Then
                    sqlQuery = sqlQuery + " AND STORERETMAST.OU_CODE = ? "
                    _Command.Parameters.AddWithValue("OU_CODE", _storeRetDto.outletCode.Trim())
                End If
                If _storeRetDto.StoreCode.Trim().Length > 0 Then
                    sqlQuery = sqlQuery + " AND STORERETMAST.ST_CODE = ?  "
                    _Command.Parameters.AddWithValue("ST_CODE", _storeRetDto.StoreCode.Trim())
                End If
                If _storeRetDto.StoreRetSmNo.Trim().Length > 0 Then
                    sqlQuery = sqlQuery + " AND STORERETMAST.SM_NO = ?  "
                    _Command.Parameters.AddWithValue("SM_NO", _storeRetDto.StoreRetSmNo.Trim())
                End If
                If _storeRetDto.StoreRetUser.Trim().Length > 0 Then
                    ' The user is compared case-insensitively because both the column and the
                    ' value are upper-cased.
                    sqlQuery = sqlQuery + " AND UPPER(STORERETMAST.SMC_RETURBY) = ?  "
                    _Command.Parameters.AddWithValue("SMC_RETURBY", _storeRetDto.StoreRetUser.Trim().ToUpper())
                End If
                If _storeRetDto.StoreRetFinYear.Trim().Length > 0 Then
                    sqlQuery = sqlQuery + " AND STORERETMAST.SMC_FINYEAR=?"
                    _Command.Parameters.AddWithValue("SMC_FINYEAR", _storeRetDto.StoreRetFinYear.Trim())
                End If
                If _storeRetDto.StoreRetSlno.Trim().Length > 0 Then
                    ' Unlike the exact SM_NO filter above, this is a contains match; a value of
                    ' "12" matches any SM_NO that has 12 anywhere in it.
                    sqlQuery = sqlQuery + " AND STORERETMAST.SM_NO like '%' || ? || '%'"
                    _Command.Parameters.AddWithValue("SM_NO_LIKE", _storeRetDto.StoreRetSlno.Trim())
                End If

                If _storeRetDto.StoreRetSmcSlno.Trim().Length > 0 Then
                    sqlQuery = sqlQuery + " AND STORERETMAST.SMC_SLNO = ?"
                    _Command.Parameters.AddWithValue("SMC_SLNO", _storeRetDto.StoreRetSmcSlno.Trim())
                End If
            End If


            ' The hospital filter is appended after all the DTO filters, so its parameter must
            ' stay last among the bound values.
            If GetHospitalSettings.CentralHospital = True Then
                sqlQuery = sqlQuery + " AND STORERETMAST.SMC_MHCODE=? "
                _Command.Parameters.AddWithValue("SMC_MHCODE", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            End If

            ' When frmPrint is set, the range covers whole days from 00:00:00 on the from date
            ' through 23:59:59 on the to date. Without frmPrint or a DTO, the list has no date
            ' limit.
            If frmPrint AndAlso _storeRetDto IsNot Nothing Then
                sqlQuery = sqlQuery + " AND STORERETMAST.SMD_DATE >= TO_DATE ('" + _storeRetDto.StoreRetFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sqlQuery = sqlQuery + " AND STORERETMAST.SMD_DATE <= TO_DATE ('" + _storeRetDto.StoreRetToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If

            sqlQuery = sqlQuery + " ORDER BY STORERETMAST.SMC_SLNO DESC"



            _Command.CommandText = sqlQuery
            Using reader As OleDbDataReader = _Command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of the return whose SMC_SLNO equals the DTO's StoreRetSlno, with
    ''' header, outlet, store and item data joined in, or Nothing on error. A Nothing StoreRetSlno
    ''' throws at Trim and ends in that same Nothing result.
    ''' </summary>
    Public Function GetReturnItemList(ByVal _storeRetDto As StoreNewReturnDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Command As New OleDbCommand
        Dim _Connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection
            ' RowSlno and IndexSlno are two copies of the same numbering by item code.
            sqlQuery = "  SELECT ROW_NUMBER() OVER(ORDER BY STORERETDETL.IT_CODE) AS RowSlno,"
            sqlQuery += "ROW_NUMBER() OVER(ORDER BY STORERETDETL.IT_CODE)      AS IndexSlno,"
            sqlQuery += " STORERETMAST.SMD_DATE ReqDate,"
            sqlQuery += " to_char(STORERETMAST.SMD_DATE,'dd/MM/yyyy') SMDDATE ,   "
            sqlQuery += "  STORERETMAST.SM_NO,"
            sqlQuery += "  STORERETMAST.SMC_SLNO SrcSlno,"
            sqlQuery += "  STORERETDETL.IT_CODE MedCode,"
            sqlQuery += " STORERETDETL.ITC_DOCTYPE,"
            sqlQuery += " STORERETDETL.  ITN_PRATE Prate,"
            sqlQuery += " ROUND(STORERETDETL.SDN_QTY,2) SupQty,"
            sqlQuery += "  STORERETDETL.Itn_Mrp SDN_AMOUNT,"
            sqlQuery += "  STORERETDETL.ST_CODE,"
            sqlQuery += "  SDC_MHCODE,"
            sqlQuery += "  STORERETDETL.OU_CODE,"
            sqlQuery += " MEDDESC.ITC_ALIAS MedAlias,"
            sqlQuery += "  MEDDESC.ITC_DESC MedDesc,"
            sqlQuery += " MEDCATEGORY.MCC_DESC MedCatName,"
            sqlQuery += "  MEDCATEGORY.mcc_batchrqd,"
            sqlQuery += " MEDCATEGORY.MC_CODE MedCatCode,"
            sqlQuery += " OUTLET.OUC_DESC,"
            sqlQuery += " PSTPARAM.PSC_DESC,"
            sqlQuery += " STORERETDETL.ITC_BATCHNO BATCH,"
            sqlQuery += " STORERETDETL. ITD_EXPDATE EXPIRY,"
            sqlQuery += " NVL(STORERETMAST.SMC_CANCEL,'N') SrcCancel,0 OrderNo,"
            ' IssNo is the highest issue number among the issue rows that share this line's
            ' SIC_SLNO, or null when there are none.
            sqlQuery += " (select max(SISMEDDETL.Si_No) from SISMEDDETL where SISMEDDETL.SIC_SLNO    =STORERETDETL.SIC_SLNO)IssNo,"
            sqlQuery += " STORERETMAST.SMC_RETURBY ReqUser,STORERETDETL.SDN_QOH IssQty,STORERETDETL.ITC_DOCNO DocNo,"
            sqlQuery += " STORERETDETL.ITC_DOCTYPE DocType,STORERETDETL.SIC_SLNO SSlno,STORERETDETL. ITC_SLNO ItcSlno,"
            ' Amount uses the same per-unit rule as getItemIssue: 'N' keeps the rate, 'B' divides
            ' by pack and strip, and other types divide by strip, with 0 or null treated as 1.
            sqlQuery += " DECODE ( STORERETDETL.Itc_Purtype, 'N', STORERETDETL.Itn_Prate, 'B', STORERETDETL.Itn_Prate / (DECODE (STORERETDETL.Itn_Pack, 0, 1, NVL (STORERETDETL.Itn_Pack, 1)))"
            sqlQuery += " /(DECODE (STORERETDETL.Itn_Strip, 0, 1,NVL (STORERETDETL.Itn_Strip, 1))), STORERETDETL.Itn_Prate / (DECODE (STORERETDETL.Itn_Strip, 0, 1, NVL (STORERETDETL.Itn_Strip, 1)))) AS Amount,"
            sqlQuery += "  STORERETMAST.SMC_RECVDBY ReceivedBy,STORERETMAST.SMC_ENTREMARKS "
            sqlQuery += " FROM STORERETDETL,OUTLET,PSTPARAM,MEDCATEGORY,MEDDESC,STORERETMAST  "
            sqlQuery += " WHERE  STORERETDETL.OU_CODE=OUTLET.OU_CODE  "
            sqlQuery += " AND STORERETDETL.ST_CODE=PSTPARAM.ST_CODE   "
            sqlQuery += " AND STORERETDETL.IT_CODE=MEDDESC.IT_CODE   "
            sqlQuery += "  AND MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE   "
            sqlQuery += "  AND STORERETMAST.SMC_SLNO=STORERETDETL.SMC_SLNO   "
            ' The hospital parameter is bound before SMC_SLNO because its ? comes earlier in the
            ' SQL.
            If GetHospitalSettings.CentralHospital = True Then
                sqlQuery = sqlQuery + "  AND STORERETDETL.SDC_MHCODE=? "
                _Command.Parameters.AddWithValue("SDC_MHCODE", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            End If
            sqlQuery = sqlQuery + " AND STORERETDETL.SMC_SLNO=?"
            _Command.Parameters.AddWithValue("SMC_SLNO", _storeRetDto.StoreRetSlno.Trim())
            _Command.CommandText = sqlQuery
            Using reader As OleDbDataReader = _Command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns False when any detail line of the return has SMC_MARK = 'Y', and True otherwise,
    ''' including when the return has no lines. A failed query also returns False, so a caller
    ''' cannot tell an error from a marked return.
    ''' </summary>
    Public Function CheckForStoreRet(ByVal _storeretDto As StoreNewReturnDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _Command As New OleDbCommand
        Dim _Connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection
            sqlQuery = "SELECT *  FROM  Storeretdetl WHERE  Smc_Slno=?"
            ' A Nothing StoreRetSlno is bound as an empty string, so it does not throw here.
            _Command.Parameters.AddWithValue("Smc_Slno", If(_storeretDto.StoreRetSlno, String.Empty))
            _Command.CommandText = sqlQuery
            Using reader As OleDbDataReader = _Command.ExecuteReader()
                dt.Load(reader)
            End Using

            ' The filter runs in memory on the loaded rows, so it relies on SELECT * returning an
            ' SMC_MARK column.
            If dt.Select("SMC_MARK = 'Y'").Count() > 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks a return cancelled, first its detail lines and then its header, inside one
    ''' transaction. It returns True only after the commit, and on any failure it rolls back and
    ''' returns False.
    ''' </summary>
    Public Function CancelReturnRequest(ByVal _storeRetDto As StoreNewReturnDto) As Boolean
        Dim dbTrans As OleDbTransaction = Nothing
        Dim _Command As New OleDbCommand
        Dim _Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim i As Integer = 0
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection
            ' Both updates share this transaction, so lines and header are cancelled together or
            ' not at all.
            dbTrans = _Connection.BeginTransaction()
            _Command.Transaction = dbTrans

            Dim sqlQuery As String = "Update Storeretdetl Set Smc_Cancel = 'Y'  Where Smc_Slno = ?"
            _Command.Parameters.AddWithValue("Smc_Slno", _storeRetDto.StoreRetSlno.Trim)
            _Command.CommandText = sqlQuery
            i = _Command.ExecuteNonQuery()
            ' Updating no rows counts as a failure; throwing here sends control to the Catch,
            ' which rolls back.
            If i = 0 Then Throw New Exception("Storeretdetl > No Row Updated")

            sqlQuery = "Update Storeretmast Set Smc_Cancel = 'Y',Smc_Canuscode=?,SMD_CANDATE=SYSDATE," _
            & "SMC_REMARKS=? Where Smc_Slno = ?"
            ' The command is reused for the header update, so the old parameter must be cleared
            ' before these three are bound in the order of their ? markers.
            _Command.Parameters.Clear()
            ' The cancelling user comes from the session, and the cancel reason falls back to an
            ' empty string when it is Nothing.
            _Command.Parameters.AddWithValue("Smc_Canuscode", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
            _Command.Parameters.AddWithValue("SMC_REMARKS", If(_storeRetDto.SrRetCanReason, String.Empty))
            _Command.Parameters.AddWithValue("Smc_Slno", _storeRetDto.StoreRetSlno.Trim)
            _Command.CommandText = sqlQuery
            i = _Command.ExecuteNonQuery()
            If i = 0 Then Throw New Exception("Storeretmast > No Row Updated")

            dbTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' dbTrans is still Nothing when the failure happens before BeginTransaction, for
            ' example while opening the connection, so there is nothing to roll back then.
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

End Class
