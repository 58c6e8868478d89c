' Reads and updates pharmacy store purchasing data in an Oracle database over OleDb. It covers
' unmarked store-issue headers, the item-level and order-level other charges of a purchase order,
' GRNs waiting for approval or dispatch along with their line items, per-batch GRN charges, and
' the approval or dispatch flags themselves. Each method builds its SQL by string concatenation
' with positional ? placeholders and binds values in the same order. It then loads the reader into
' a DataTable or list and disposes the command and connection in Finally. Failures are logged
' through AppSettings.SaveTextToFile and reach the caller as Nothing or False, so callers must
' check for those values.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class PharmacyStoreDAL



    ''' <summary>
    ''' Returns the issue headers for one destination store that are neither marked nor cancelled,
    ''' oldest SID_DATE first. NVL treats a null mark or cancel flag as 'N', so rows never flagged
    ''' are included.
    ''' </summary>
    Public Function GetMasterDataForSRMarking(ByVal St_Code As String) As DataTable
        Dim _retDT As New DataTable
        Dim _AppSettings As New AppSettings
        Dim _sqlCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection()
        Dim _strSql As String = ""
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _sqlCmd.Connection = _sqlCon
            _strSql = "SELECT "
            _strSql = _strSql & " SISMEDMAST.SIC_SLNO AS ReqNo,"
            _strSql = _strSql & "  SISMEDMAST.SI_NO AS IssueNo, SISMEDMAST.SID_DATE ,SISMEDMAST.SIC_ISSUEDBY , SISMEDMAST.SIC_RECVDBY , SISMEDMAST.SIC_MARK , SISMEDMAST.SIC_DESTSTCODE "
            _strSql = _strSql & " FROM SISMEDMAST"
            _strSql = _strSql & " WHERE NVL(SISMEDMAST.SIC_MARK,'N') = 'N' AND "
            _strSql = _strSql & " SISMEDMAST.SIC_DESTSTCODE = ? and nvl(SISMEDMAST.SIC_CANCEL,'N') = 'N'"
            ' OleDb ignores parameter names and binds values to the ? markers strictly in the
            ' order they are added. The store code must therefore be added before the head-office
            ' code, matching the SQL text order.
            _sqlCmd.Parameters.AddWithValue("@St_Code", If(St_Code, ""))
            _strSql = _strSql & " and SISMEDMAST.SIC_DESTMHCODE=?"
            ' The destination head-office code comes from the session, not from an argument. If
            ' the "HoCode" session entry is missing, ToString throws inside the Try, and the
            ' method logs the error and returns Nothing.
            _sqlCmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString())
            _strSql = _strSql & " ORDER BY SISMEDMAST.SID_DATE"
            _sqlCmd.CommandText = _strSql
            ' DataTable.Load takes its columns from the reader, so the result uses the SQL aliases
            ' ReqNo and IssueNo together with the raw SISMEDMAST column names.
            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader()
                _retDT.Load(_dr)
            End Using
            Return _retDT
        Catch ex As Exception
            ' The log line records the declaring type, the method name, the exception message and
            ' the current request's raw URL. It therefore needs a live HttpContext, which every
            ' logging path in this file assumes.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one OtherChargesData object per non-cancelled item-level charge row of a purchase
    ''' order. Each object carries the charge description, the item's tax amount from PORDDETL, and
    ''' Saved/Removed flags that tell the caller whether the row is already stored.
    ''' </summary>
    Public Function GetOtherChargeData(ByVal POCSLNO As String, Optional Type As Char = "E"c) As List(Of OtherChargesData)
        Dim _retGList As New List(Of OtherChargesData)
        Dim _AppSettings As New AppSettings
        Dim _sqlCmd As OleDbCommand
        Dim _sqlCon As OleDbConnection
        Dim _strSql As String = ""
        _sqlCon = New OleDbConnection()
        _sqlCmd = New OleDbCommand()
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()

            _sqlCmd.Connection = _sqlCon

            _strSql = "SELECT POC_SLNO, "
            _strSql = _strSql & "  IT_CODE, "
            _strSql = _strSql & "  CH_CODE, "
            _strSql = _strSql & "  PON_PER, "
            _strSql = _strSql & "  PON_AMOUNT, "
            _strSql = _strSql & "  (SELECT CHC_DESC FROM CHARGES WHERE CHARGES.CH_CODE= POITEMCHARGES.CH_CODE "
            _strSql = _strSql & "  )CHC_DESC, "
            ' ROWNUM numbers the returned rows from 1 in the order they are fetched, and SL is
            ' taken from that number. With no ORDER BY, the numbering follows the database's fetch
            ' order.
            _strSql = _strSql & "  ROWNUM SL, "
            ' This scalar subquery must find at most one non-cancelled PORDDETL row for the item
            ' and order. If it finds more, Oracle raises an error, which is logged, and the method
            ' returns Nothing. If it finds none, the value is null and becomes 0 below.
            _strSql = _strSql & "  (SELECT PDN_TAXAMT "
            _strSql = _strSql & "  FROM PORDDETL "
            _strSql = _strSql & "  WHERE PORDDETL.IT_CODE=POITEMCHARGES.IT_CODE "
            _strSql = _strSql & "  AND PORDDETL.POC_SLNO =POITEMCHARGES.POC_SLNO "
            _strSql = _strSql & "  And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            _strSql = _strSql & "  )PDN_TAXAMT, "
            ' Type 'A' marks every row as not yet saved (SAVED = 0). The default 'E', or any other
            ' value, marks rows as saved (SAVED = 1). For example, GetOtherChargeData(no, "A"c)
            ' gives Saved = 0 on each object.
            If Type = "A" Then
                _strSql = _strSql & "  0 SAVED, "
            Else
                _strSql = _strSql & "  1 SAVED, "
            End If
            _strSql = _strSql & "  0 removed "
            _strSql = _strSql & "FROM POITEMCHARGES "
            _strSql = _strSql & "WHERE POC_SLNO=? "
            ' String.Trim is called on the argument directly, so a Nothing order number throws
            ' inside the Try and the method returns Nothing. The other methods in this file
            ' substitute an empty string instead.
            _sqlCmd.Parameters.AddWithValue("@POCSLNO", POCSLNO.Trim())
            ' NVL counts rows whose POC_CANCEL is null as not cancelled.
            _strSql = _strSql & "AND NVL(POC_CANCEL,'N')='N'"
            _sqlCmd.CommandText = _strSql

            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader()
                Do While _dr.Read
                    Dim _retGOBJ = New OtherChargesData()
                    ' Columns are read by position: ordinal 0 (POC_SLNO) is skipped, and ordinals
                    ' 1 to 9 follow the SELECT list. Reordering or inserting a column in the SQL
                    ' silently shifts every field. Null text columns become "" and null numeric
                    ' columns become 0.
                    _retGOBJ.IT_CODE = IIf(_dr.IsDBNull(1), "", _dr.GetValue(1))
                    _retGOBJ.CH_CODE = IIf(_dr.IsDBNull(2), "", _dr.GetValue(2))
                    _retGOBJ.CHN_PER = IIf(_dr.IsDBNull(3), 0, _dr.GetValue(3))
                    _retGOBJ.CALCAMOUNT = IIf(_dr.IsDBNull(4), 0, _dr.GetValue(4))
                    _retGOBJ.CHC_DESC = IIf(_dr.IsDBNull(5), "", _dr.GetValue(5))
                    _retGOBJ.SL = IIf(_dr.IsDBNull(6), 0, _dr.GetValue(6))
                    _retGOBJ.TAXAMOUNT = IIf(_dr.IsDBNull(7), 0, _dr.GetValue(7))
                    _retGOBJ.Saved = IIf(_dr.IsDBNull(8), 0, _dr.GetValue(8))
                    _retGOBJ.Removed = IIf(_dr.IsDBNull(9), 0, _dr.GetValue(9))

                    _retGList.Add(_retGOBJ)
                Loop
            End Using
            _sqlCon.Close()
            Return _retGList

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the order-level other charges from PORDOTHR for one purchase order and the session's
    ''' store counter, with the same rownum serial and saved/removed flag columns as the item-level
    ''' query. The result is a DataTable, not a typed list.
    ''' </summary>
    Public Function GetCommonOtherChargeData(ByVal POCSLNO As String, Optional Type As Char = "E"c) As DataTable
        Dim _retDataTable As New DataTable
        Dim _AppSettings As New AppSettings
        Dim _sqlCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection()
        Dim _strSql As String = ""

        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()

            _sqlCmd.Connection = _sqlCon

            _strSql = "SELECT rownum Sl,ch_code, "
            _strSql = _strSql & "  (SELECT CHC_DESC FROM charges WHERE charges.CH_CODE=PORDOTHR.CH_CODE "
            _strSql = _strSql & "  ) CHC_DESC, "
            _strSql = _strSql & "  CHC_TYPE TYPE, "
            _strSql = _strSql & "  pon_amount CALCAMOUNT, "
            If Type = "A" Then
                _strSql = _strSql & "  0 saved, "
            Else
                _strSql = _strSql & "  1 saved, "
            End If
            _strSql = _strSql & "  0 removed "
            _strSql = _strSql & "FROM PORDOTHR "
            _strSql = _strSql & "WHERE poc_slno=? and st_code=? and nvl(POC_CANCEL,'N') = 'N'"
            _sqlCmd.Parameters.AddWithValue("@POCSLNO", If(POCSLNO, ""))
            ' The store code is read from the "StoreCounter" session entry. When that entry is
            ' absent, it binds as an empty string, which matches no real store, so the table comes
            ' back empty rather than failing.
            _sqlCmd.Parameters.AddWithValue("@StoreCounter", If(CStr(HttpContext.Current.Session("StoreCounter")), ""))

            _sqlCmd.CommandText = _strSql
            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader()
                _retDataTable.Load(_dr)
            End Using

            Return _retDataTable

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#Region "GRN Approval"
    ''' <summary>
    ''' Lists non-cancelled GRNs of one store that have a supplier, newest first. Each row carries
    ''' the supplier name, the creating user, the approving user, a computed grand total and a
    ''' GRNStatus text. The type argument selects between the approval and dispatch worklists.
    ''' </summary>
    Public Function GetGRNListForApproal(ByVal StoreCode As String, ByVal type As String, Optional grnDispatchCheck As Boolean = False) As DataTable
        Dim _strSql As String = ""
        Dim dtgrn As DataTable
        dtgrn = New DataTable
        Try
            ' Unlike the methods above, this one uses the class-level connection, command and
            ' AppSettings fields rather than locals. It also disposes them in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The command object is shared at class level, so parameters left over from an earlier
            ' call are cleared first. Otherwise the positional ? binding would pick up stale
            ' values.
            _OleDbCommand.Parameters.Clear()
            _strSql = " SELECT  PURMAST.PUD_DATE, "
            _strSql += "PURMAST.PU_NO, "
            _strSql += "PURMAST.SU_CODE, "
            _strSql += "(SELECT SUC_NAME FROM SUPPLIER WHERE SUPPLIER.SU_CODE = PURMAST.SU_CODE) SUC_NAME, "
            _strSql += " PURMAST.PUC_BILLNO, "
            _strSql += "PURMAST.PUD_BILLDATE, "
            ' AMOUNT is net plus tax, other charges, cess and rounding, minus the cash discount,
            ' with each null counted as 0. For example, 1000 + 50 + 20 + 0 + 0.4 − 10 gives
            ' 1060.4.
            _strSql += "PURMAST.PUN_AMOUNT, ((NVL(PUN_AMOUNT,0)+NVL(PUN_TAX,0)+NVL(PUN_OTHRAMT,0)+NVL(PUN_CESS,0)+NVL(PUN_ROUND,0)) - nvl(PUN_CASHDISCOUNT,0)) AMOUNT, "
            _strSql += " PURMAST.PUN_TAX, "
            _strSql += "PURMAST.PUN_OTHRAMT, "
            _strSql += "PURMAST.PUC_TYPE,  "
            _strSql += "NVL(PURMAST.PUC_CANCEL,'N') PUC_CANCEL, "
            _strSql += "PURMAST.PUC_SLNO, "
            _strSql += "PURMAST.PUN_CESS,  "
            _strSql += "PURMAST.PUN_CASHDISCOUNT, PURMAST.PUC_SLNO,"
            _strSql += "initcap(users.usc_name) usc_name,  "
            _strSql += " (select usc_name from users where us_code=PURMAST.PUC_APPUSCODE) ApprovedUser,          "
            ' The CASE branches are tested in order and the first match wins. An approved GRN in a
            ' store whose parameter requires approval for posting reports its approver, even if it
            ' is also cancelled or posted. Every other row falls through to 'Editable'.
            _strSql += "case when (select NVL(PSC_PURAPPROVALFORPOST,'N')  from pstparam where st_code =PURMAST.ST_CODE)='Y' and PURMAST.PUC_APPROVAL='Y' then 'GRN already Approved By ' ||  (select usc_name from users where us_code=PURMAST.PUC_APPUSCODE) "
            _strSql += "when NVL (PURMAST.PUC_CANCEL, 'N')='Y' then 'GRN Already Cancelled' "
            ' Applies when the head office's FAPARAM has PAC_BLKPOSTEDDATA set to 'Y' and the GRN
            ' date is on or before the POST date recorded for flag 'PUP'. Such a GRN falls inside
            ' the period already posted into FA.
            _strSql += "when (select nvl(PAC_BLKPOSTEDDATA,'N') from faparam where FAPARAM.MH_CODE=PURMAST.PUC_MHCODE)='Y' and PURMAST.PUD_DATE <= (select pod_date from post where poc_flag = 'PUP' And Post.Mh_Code = Purmast.Puc_Mhcode) then 'Cannot edit GRN Already Posted into FA' "
            _strSql += "else 'Editable' "
            _strSql += "end  GRNStatus  "
            _strSql += "FROM PURMAST, "
            _strSql += "USERS where PURMAST.US_CODE=USERS.US_CODE AND  "
            _strSql += "PURMAST.ST_CODE  = ?  "
            _OleDbCommand.Parameters.AddWithValue("@StoreCode", If(StoreCode, ""))
            ' "Appr" lists unapproved GRNs. With grnDispatchCheck it narrows them to those already
            ' dispatched. Any other type value lists GRNs that are both undispatched and
            ' unapproved, and grnDispatchCheck is ignored in that case.
            If type = "Appr" Then
                _strSql += "  And  NVL(PURMAST.PUC_APPROVAL,'N')='N'    "
                If (grnDispatchCheck) Then
                    _strSql += "  And  NVL(PURMAST.PUC_DESPATCH,'N')='Y'    "
                End If
            Else
                _strSql += "  And  NVL(PURMAST.PUC_DESPATCH,'N')='N'  And  NVL(PURMAST.PUC_APPROVAL,'N')='N'   "
            End If
            _strSql += " and NVL(PURMAST.PUC_CANCEL,'N')='N' "
            ' GRNs without a supplier code are excluded from both worklists.
            _strSql += "and PURMAST.su_code IS NOT NULL  "
            _strSql += "order by  PURMAST.PUD_DATE desc, PURMAST.PU_NO desc "
            _OleDbCommand.CommandText = _strSql
            Using _sqlDR As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtgrn.Load(_sqlDR)
            End Using
            Return dtgrn
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the line items of one GRN in one store, with description and unit-type labels. For
    ''' each item it also returns the rate, MRP, original MRP and free quantity from that item's
    ''' latest approved purchase, so the two can be compared.
    ''' </summary>
    Public Function GetGrnApprovalItemDetails(ByVal PUCSLNO As String, ByVal STCODE As String) As DataTable
        Dim _strSql As String = ""
        Dim GrnalItemDT As DataTable
        GrnalItemDT = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            _strSql = "SELECT purdetl.PDC_TYPE,purmast.PUC_SLNO, "
            _strSql += "  purdetl.IT_CODE, "
            _strSql += "  meddesc.ITC_DESC, "
            _strSql += "  purdetl.ITC_BATCHNo, "
            _strSql += "  purdetl.ITD_EXPDATE, "
            _strSql += "  purdetl.PDN_QTY, "
            _strSql += "  purdetl.PDN_FREE, "
            ' DECODE turns the stored codes 'P', 'B' and 'N' into Pack, Box and No. Any other
            ' code, or a null, gives a null label.
            _strSql += "  Decode( purdetl.ITC_FRETYPE,'P','Pack','B','Box','N','No.') ITC_FRETYPE, "
            _strSql += "  purdetl.PDN_RATE, "
            _strSql += "   Decode(purdetl.ITC_PURTYPE,'P','Pack','B','Box','N','No.') ITC_PURTYPE, "
            _strSql += "  purdetl.PDN_TAXAMT, "
            _strSql += "  purdetl.PDN_DISAMT, "
            _strSql += "  purdetl.ITN_MRP, purdetl.ITN_ORIGINALMRP, "
            _strSql += "  Decode(purdetl.ITC_MRPTYPE,'P','Pack','B','Box','N','No.') ITC_MRPTYPE,NVL(PDC_APPROVE,'N')PDC_APPROVE, "
            ' Takes, for the same item, the highest PUC_SLNO among approved and non-cancelled
            ' purdetl rows, and then one row of that GRN (rownum = 1). This can be the GRN being
            ' viewed, if its lines are already approved. With no approved history, NVL returns 0.
            ' The next three subqueries repeat this lookup for MRP, original MRP and free
            ' quantity.
            _strSql += " nvl((SELECT NVL(P1.PDN_RATE,0) "
            _strSql += "FROM purdetl P1 "
            _strSql += "WHERE P1.PUC_SLNO IN "
            _strSql += "  (SELECT MAX ( P2.PUC_SLNO ) FROM purdetl P2 WHERE P2.it_code=purdetl.it_code AND nvl(P2.PDC_APPROVE,'N')='Y' AND NVL(P2.PDC_CANCEL,'N') = 'N' "
            _strSql += "  ) "
            _strSql += "AND rownum    =1 "
            _strSql += "AND P1.it_code=purdetl.it_code "
            _strSql += "),0)lastrat, "
            _strSql += "nvl((SELECT NVL(P1.ITN_MRP,0) "
            _strSql += "FROM purdetl P1 "
            _strSql += "WHERE P1.PUC_SLNO IN "
            _strSql += "  (SELECT MAX ( P2.PUC_SLNO ) FROM purdetl P2 WHERE P2.it_code=purdetl.it_code AND nvl(P2.PDC_APPROVE,'N')='Y' AND NVL(P2.PDC_CANCEL,'N') = 'N' "
            _strSql += "  ) "
            _strSql += "AND rownum    =1 "
            _strSql += "AND P1.it_code=purdetl.it_code "
            _strSql += "),0) lastitn_mrp, "
            _strSql += "nvl((SELECT NVL(P1.itn_originalmrp,0) "
            _strSql += "FROM purdetl P1 "
            _strSql += "WHERE P1.PUC_SLNO IN "
            _strSql += "  (SELECT MAX ( P2.PUC_SLNO ) FROM purdetl P2 WHERE P2.it_code=purdetl.it_code AND nvl(P2.PDC_APPROVE,'N')='Y' AND NVL(P2.PDC_CANCEL,'N') = 'N' "
            _strSql += "  ) "
            _strSql += "AND rownum    =1 "
            _strSql += "AND P1.it_code=purdetl.it_code "
            _strSql += "),0)lastitn_originalmrp, "
            _strSql += "nvl((SELECT NVL(P1.pdn_Free,0) "
            _strSql += "FROM purdetl P1 "
            _strSql += "WHERE P1.PUC_SLNO IN "
            _strSql += "  (SELECT MAX ( P2.PUC_SLNO ) FROM purdetl P2 WHERE P2.it_code=purdetl.it_code AND nvl(P2.PDC_APPROVE,'N')='Y' AND NVL(P2.PDC_CANCEL,'N') = 'N' "
            _strSql += "  ) "
            _strSql += "AND rownum    =1 "
            _strSql += "AND P1.it_code=purdetl.it_code "
            _strSql += "),0)lastfree"
            _strSql += " FROM purdetl, "
            _strSql += "  purmast,meddesc "
            ' Items are joined to purmast by serial number and to meddesc for ITC_DESC. The (+)
            ' marker is Oracle's outer-join notation, placed on the purdetl side.
            _strSql += "WHERE purmast.PUC_SLNO=purdetl.PUC_SLNO and  meddesc.IT_CODE= purdetl.IT_CODE(+) "
            _strSql += "AND purmast.ST_CODE   =? "
            ' The store code is added before the GRN serial because its ? appears first in the SQL
            ' text.
            _OleDbCommand.Parameters.AddWithValue("@STCODE", If(STCODE, ""))
            _strSql += "AND purmast.PUC_SLNO  =? "
            _OleDbCommand.Parameters.AddWithValue("@PUCSLNO", If(PUCSLNO, ""))

            _OleDbCommand.CommandText = _strSql
            Using _sqlDR As OleDbDataReader = _OleDbCommand.ExecuteReader()
                GrnalItemDT.Load(_sqlDR)
            End Using
            Return GrnalItemDT
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets either the approval or the dispatch flags, user and date on each GRN in the list inside
    ''' one transaction. It returns True only when every update succeeds. Any exception rolls back
    ''' all of them and returns False.
    ''' </summary>
    Public Function UpdateGrnApprDisp(ByVal PUCSLNO As List(Of GRnApprovDispatch), ByVal STCODE As String, ByVal type As String, Optional ByVal _STOCKAFTERAPPROVAL As String = "N") As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbCommand As New OleDbCommand()
        Dim _OleDbTransaction As OleDbTransaction
        Dim _RecordsAffected As Integer
        Dim str As String = ""
        Dim dtgrnAppr As New DataTable
        Dim CLoopItcCount As Integer = 0
        ' The connection is opened and the transaction started before the Try. A failure at this
        ' stage therefore reaches the caller as an exception rather than as False.
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        Try
            For Each _pucItem As GRnApprovDispatch In PUCSLNO
                ' One command is reused for every GRN in the list, so its parameters are cleared
                ' before each statement is built.
                _OleDbCommand.Parameters.Clear()
                str = "update PURMAST set "
                If type = "Appr" Then
                    str += " PUC_APPROVAL='Y',PUC_APPUSCODE =?, PUC_APPDATE= to_date(?,'DD/MM/YYYY')"
                    ' Each list item is cast to DTO to read UserCode, so every GRnApprovDispatch
                    ' passed in must be a DTO. A null user code binds as an empty string.
                    _OleDbCommand.Parameters.AddWithValue("@UserCode", If(DirectCast(_pucItem, DTO).UserCode, ""))
                    ' The date string is produced in dd/MM/yyyy format to match the 'DD/MM/YYYY'
                    ' mask in to_date. Changing either one alone would make Oracle misread or
                    ' reject the date.
                    _OleDbCommand.Parameters.AddWithValue("@ApprovDate", If(_genFun.GetDateString(_pucItem.ApprovDispatchDate, "dd/MM/yyyy"), ""))
                ElseIf type = "Disp" Then
                    str += " PUC_DESPATCH='Y',PUC_DESPATCHUSCODE =?, PUD_DESPATCHDATE= to_date(?,'DD/MM/YYYY')"
                    _OleDbCommand.Parameters.AddWithValue("@UserCode", If(DirectCast(_pucItem, DTO).UserCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("@DispatchDate", If(_genFun.GetDateString(_pucItem.ApprovDispatchDate, "dd/MM/yyyy"), ""))
                End If
                str += " where PUC_SLNO =? And  ST_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("@PUCSLNO", If(_pucItem.PUCSLNO, ""))
                _OleDbCommand.Parameters.AddWithValue("@STCODE", If(STCODE, ""))
                _OleDbCommand.CommandText = str
                ' The number of affected rows is kept so the line-level approval below runs only
                ' when the header update actually matched this GRN serial in this store.
                _RecordsAffected = _OleDbCommand.ExecuteNonQuery
                ' When stock is posted after approval ("Y"), approving a GRN also stamps every
                ' purdetl line of that GRN as approved with the same user and date. Dispatch never
                ' touches purdetl.
                If (type = "Appr") AndAlso _STOCKAFTERAPPROVAL = "Y" AndAlso _RecordsAffected > 0 Then
                    _OleDbCommand.Parameters.Clear()
                    str = "update purdetl set "
                    str += " PDC_APPROVE='Y',PDC_APPROVEUSCODE =?, PDD_APPROVEDT= to_date(?,'DD/MM/YYYY')"
                    _OleDbCommand.Parameters.AddWithValue("@UserCode", If(DirectCast(_pucItem, DTO).UserCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("@ApprovDate", If(_genFun.GetDateString(_pucItem.ApprovDispatchDate, "dd/MM/yyyy"), ""))
                    str += " where PUC_SLNO =? And  ST_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("@PUCSLNO", If(_pucItem.PUCSLNO, ""))
                    _OleDbCommand.Parameters.AddWithValue("@STCODE", If(STCODE, ""))
                    _OleDbCommand.CommandText = str
                    _OleDbCommand.ExecuteNonQuery()
                End If
            Next
            ' The commit runs only after every GRN in the list has been processed. An empty list
            ' commits nothing and still returns True.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The rollback undoes the header and line updates for all GRNs processed so far in
            ' this call, not just the one that failed.
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns the charges (code, description, alias and amount) recorded in PURITEMCHARGES for one
    ''' batch line of a GRN, identified by GRN serial, batch serial, item and line type. Cancelled
    ''' charge rows are skipped.
    ''' </summary>
    Public Function GetBatchWiseOtherCharges(ByVal PUC_SLNO As String, ByVal ITC_SLNO As String, ByVal IT_CODE As String, ByVal PDC_TYPE As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtGRNOtherCharges As New DataTable
        Dim _sqlCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _strSql As String = ""
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _sqlCmd.Connection = _sqlCon
            _strSql = _strSql & "SELECT PURITEMCHARGES.CH_CODE, "
            _strSql = _strSql & "  CHARGES.CHC_DESC, CHARGES.CHC_ALIAS, "
            _strSql = _strSql & "  PURITEMCHARGES.PUN_AMOUNT "
            _strSql = _strSql & "FROM PURITEMCHARGES, "
            _strSql = _strSql & "  CHARGES "
            _strSql = _strSql & "WHERE PUC_SLNO            =? "
            ' VB's Trim returns "" for Nothing, so missing keys bind as empty strings and produce
            ' an empty table instead of an error.
            _sqlCmd.Parameters.AddWithValue("@PUC_SLNO", Trim(PUC_SLNO))
            _strSql = _strSql & "AND ITC_SLNO              =? "
            _sqlCmd.Parameters.AddWithValue("@ITC_SLNO", Trim(ITC_SLNO))
            _strSql = _strSql & "AND IT_CODE               =? "
            _sqlCmd.Parameters.AddWithValue("@IT_CODE", Trim(IT_CODE))
            _strSql = _strSql & "AND PDC_TYPE              =? "
            ' PDC_TYPE is trimmed and upper-cased before binding, so a value like " p" matches a
            ' stored 'P'.
            _sqlCmd.Parameters.AddWithValue("@PDC_TYPE", UCase(Trim(PDC_TYPE)))
            _strSql = _strSql & "AND NVL(PUC_CANCEL,'N')   ='N' "
            ' This inner join drops any charge whose code has no CHARGES row, so such charges
            ' never appear in the result.
            _strSql = _strSql & "AND PURITEMCHARGES.CH_CODE=CHARGES.CH_CODE "
            _sqlCmd.CommandText = _strSql

            Using _sqlDR As OleDbDataReader = _sqlCmd.ExecuteReader()
                dtGRNOtherCharges.Load(_sqlDR)
            End Using
            Return dtGRNOtherCharges
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

End Class
