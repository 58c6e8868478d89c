' Reads and updates indent records for the authorization and purchase-order request screens,
' building each SQL statement as a string and running it over OLE DB. Each read method opens its
' own connection from AppSettings, loads the rows into a DataTable and, if anything throws, logs
' the error and returns Nothing. Callers must therefore tell a failed read (Nothing) from a read
' that found no rows (an empty table). The save methods run every statement for the whole input
' list inside one transaction; on any error they roll back and return False. Text values pass
' through SqlText, which doubles single quotes, and several queries also filter by the HoCode
' value held in the web session.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Public Class IndentAuthorizeDAL
    '*******************************************************************
    '*ClassName        IndentAuthorizeDAL                              *
    '*Descripton       All data manipulation related to the IndentAuth *
    ' *      orize will be defined here                                *
    '*CreatedOn        24.09.2008  (dd.mm.yyyy)                         *
    '*LastModifiedOn   14.10.2008  (dd.mm.yyyy)                         *
    '*******************************************************************

    Dim sClinicalUser As String = String.Empty

    ''' <summary>
    ''' _appSetting, _sqlCon and _OleDbCommand are used only by SaveQuotationLinkingHospitalData.
    ''' Every other method creates, uses and disposes its own AppSettings, connection and command
    ''' locals, so those methods share no connection state with each other.
    ''' </summary>
    Dim _appSetting As New AppSettings
    Dim _sqlCon As New OleDbConnection
    Dim _oleDbTrans As OleDbTransaction
    Dim _OleDbCommand As New OleDbCommand

    Dim _genFun As New ClassDbFunctions
    ''' <summary>
    ''' Returns one row for each unmarked detail line of every uncancelled indent of store ST_CODE,
    ''' joined to the store's stock record for the same item. indentNo narrows the result to a
    ''' single indent number. fdate and todate must be dd/MM/yyyy text because they are spliced into
    ''' to_date with that mask. Rows come back newest indent number first, then by indent date, line
    ''' serial and item description.
    ''' </summary>
    Public Function Authorizeload(ByVal ST_CODE As String, _
                                        Optional ByVal indentNo As String = "", _
                                        Optional ByVal fdate As String = "", _
                                        Optional ByVal todate As String = "") As DataTable
        Dim tmpSetting As New AppSettings
        Dim _oleDbCon As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim _dt As New DataTable
        Dim sSqlStr As String = ""
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon

            sSqlStr = "  SELECT INDENTDETL.INC_SLNO, "
            sSqlStr = sSqlStr & "         INDENTMAST.IN_NO, "
            sSqlStr = sSqlStr & "         INDENTMAST.IND_DATE, "
            sSqlStr = sSqlStr & "         INDENTMAST.OU_CODE, "
            sSqlStr = sSqlStr & "         INDENTDETL.IT_CODE, "
            sSqlStr = sSqlStr & "         NVL (INDENTDETL.INC_MARK, 'N') INC_MARK, "
            sSqlStr = sSqlStr & "         INN_QTY, "
            sSqlStr = sSqlStr & "         INDENTDETL.DA_CODE, "
            ' ITN_QOH adds the store's own quantity on hand to the pharmacy quantity for the same
            ' item and head office. A missing store value, or a pharmacy subquery that finds
            ' nothing, counts as 0.
            sSqlStr = sSqlStr & "NVL(NVL(PSTMEDDETL.ITN_QOH,0)+ NVL( "
            sSqlStr = sSqlStr & "(SELECT NVL( "
            sSqlStr = sSqlStr & "  CASE "
            ' For breakable items with a positive break quantity, pharmacy stock is given as whole
            ' units and loose pieces joined by a dot. Example: summed ITN_QOH 3, break quantity 10
            ' and 4 loose give (3*10+4)=34, TRUNC(34/10)=3 and MOD(34,10)=4, so '3.4'. The part
            ' after the dot is a piece count, not a decimal fraction: 2 units plus 12 loose with
            ' break quantity 15 yield '2.12'. Other items return the plain summed QOH as text.
            sSqlStr = sSqlStr & "    WHEN MAX(M.ITC_BREAKABLE)      ='Y' "
            sSqlStr = sSqlStr & "    AND SUM(NVL(M.ITN_BREAKQTY,0)) > 0 "
            sSqlStr = sSqlStr & "    THEN TRUNC(((SUM(phameddetl.ITN_QOH) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((phameddetl.ITN_LOSSE),0)))/ MAX(NVL(M.ITN_BREAKQTY,0))) "
            sSqlStr = sSqlStr & "      || '.' "
            sSqlStr = sSqlStr & "      || mod((SUM(phameddetl.ITN_QOH) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((phameddetl.ITN_LOSSE),0)), MAX(NVL(M.ITN_BREAKQTY,0))) "
            sSqlStr = sSqlStr & "    ELSE TO_CHAR(SUM(phameddetl.ITN_QOH)) "
            sSqlStr = sSqlStr & "  END,0) "
            sSqlStr = sSqlStr & "FROM phameddetl, "
            sSqlStr = sSqlStr & "  MEDDESC M "
            sSqlStr = sSqlStr & "WHERE INDENTDETL.it_code  =phameddetl.it_code "
            sSqlStr = sSqlStr & "AND M.it_code             =phameddetl.it_code "
            ' The pharmacy stock is limited to the head-office code stored in the session, so this
            ' query needs a current web request with session state.
            sSqlStr = sSqlStr & "AND phameddetl.phc_mhcode ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "' "
            sSqlStr = sSqlStr & "),0),0)ITN_QOH,"
            sSqlStr = sSqlStr & "         0 CONS, "
            sSqlStr = sSqlStr & "         INDENTDETL.SU_CODE, "
            sSqlStr = sSqlStr & "         INDENTDETL.ITN_SLNO, "
            sSqlStr = sSqlStr & "         INDENTDETL.SU_CODE TEMP, "
            sSqlStr = sSqlStr & "         INDENTMAST.US_CODE, "
            sSqlStr = sSqlStr & "         (SELECT OUTLET.OUC_DESC "
            sSqlStr = sSqlStr & "            FROM OUTLET "
            sSqlStr = sSqlStr & "           WHERE OUTLET.OU_CODE = INDENTMAST.OU_CODE) "
            sSqlStr = sSqlStr & "            OUC_DESC, "
            sSqlStr = sSqlStr & "         (SELECT SUPPLIER.SUC_NAME "
            sSqlStr = sSqlStr & "            FROM SUPPLIER "
            sSqlStr = sSqlStr & "           WHERE SUPPLIER.SU_CODE = INDENTDETL.SU_CODE) "
            sSqlStr = sSqlStr & "            SUC_NAME, "
            sSqlStr = sSqlStr & "         (SELECT MEDDESC.ITC_DESC "
            sSqlStr = sSqlStr & "            FROM MEDDESC "
            sSqlStr = sSqlStr & "           WHERE MEDDESC.IT_CODE = INDENTDETL.IT_CODE) "
            sSqlStr = sSqlStr & "            ITC_DESC "
            sSqlStr = sSqlStr & "    FROM INDENTMAST, "
            sSqlStr = sSqlStr & "         INDENTDETL, "
            sSqlStr = sSqlStr & "         PSTMEDDETL, "
            sSqlStr = sSqlStr & "         MEDDESC "
            ' These are inner joins, so a detail line whose item has no PSTMEDDETL row for this
            ' store, or no MEDDESC row, does not appear at all.
            sSqlStr = sSqlStr & "   WHERE     INDENTDETL.INC_SLNO = INDENTMAST.INC_SLNO "
            sSqlStr = sSqlStr & "         AND INDENTDETL.IT_CODE = PSTMEDDETL.IT_CODE "
            sSqlStr = sSqlStr & "         AND MEDDESC.IT_CODE = INDENTDETL.IT_CODE "
            ' Only uncancelled headers and not-yet-marked lines are listed. The save methods set
            ' INC_MARK to 'Y', so a line drops out of this list once it has been authorized.
            sSqlStr = sSqlStr & "         AND NVL (INDENTMAST.INC_CANCEL, 'N') = 'N' "
            sSqlStr = sSqlStr & "         AND NVL (INDENTDETL.INC_MARK, 'N') = 'N' "
            sSqlStr = sSqlStr & "         AND INDENTMAST.ST_CODE = '" & SqlText(ST_CODE.Trim) & "' "
            sSqlStr = sSqlStr & "         AND PSTMEDDETL.ST_CODE = INDENTMAST.ST_CODE "
            ' The indent-number filter is added only when indentNo has some non-blank text.
            If Len(Trim(indentNo)) > 0 Then
                sSqlStr = sSqlStr & "         AND INDENTMAST.IN_NO ='" & SqlText(indentNo) & "'"
            End If
            ' The date filter is added only when both bounds are non-blank; if only one is given,
            ' no date filter applies. The appended times make the range cover whole days: fdate D1
            ' and todate D2 give D1 00:00:00 through D2 23:59:59.
            If Len(Trim(fdate)) > 0 And Len(Trim(todate)) > 0 Then
                sSqlStr = sSqlStr & "      AND INDENTMAST.IND_DATE between to_date('" & SqlText(fdate) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sSqlStr = sSqlStr & "      AND to_date('" & SqlText(todate) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            sSqlStr = sSqlStr & "   ORDER BY INDENTMAST.IN_NO desc ,INDENTMAST.IND_DATE DESC, INDENTDETL.INC_SLNO, MEDDESC.ITC_DESC ASC "

            _cmd.CommandText = sSqlStr
            Using dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(dr)
            End Using
            _oleDbCon.Close()
            Return _dt
        Catch ex As Exception
            ' Logs the class and method name, the message and the request URL through AppSettings.
            ' The method then returns Nothing instead of rethrowing; every method in this class
            ' handles errors this way.
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both success and failure. Disposing the connection also closes it,
            ' which covers the error path where the Close call above was skipped.
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Totals the issued quantity per item for store ST_CODE over the last days days and returns
    ''' IT_CODE with the summed sin_qty, ordered by item code. The window runs from sysdate minus
    ''' days up to sysdate, and both ends keep the time of day. For example, days = 30 run at midday
    ''' covers midday 30 days earlier until now. Items with no issues in the window are absent from
    ''' the result rather than listed with zero.
    ''' </summary>
    Public Function consumptiondays(ByVal ST_CODE As String, ByVal days As Integer) As DataTable
        Dim tmpSetting As New AppSettings
        Dim _oleDbCon As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim _dt As New DataTable
        Dim sSqlStr As String = ""
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            sSqlStr = "  SELECT sismeddetl.IT_CODE,    "
            sSqlStr = sSqlStr & "            sum(sismeddetl.sin_qty) sin_qty "
            sSqlStr = sSqlStr & "    FROM SISMEDDETL,    "
            sSqlStr = sSqlStr & "         SISMEDMAST   "
            sSqlStr = sSqlStr & "   WHERE ( SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO ) and   "
            ' days is an Integer, so it is concatenated as a bare number and subtracted from
            ' sysdate as whole days.
            sSqlStr = sSqlStr & "         ( SISMEDMAST.SID_DATE between sysdate-" & days & " and sysdate) and  "
            sSqlStr = sSqlStr & "            SISMEDMAST.ST_CODE ='" & SqlText(ST_CODE) & "' "
            sSqlStr = sSqlStr & "group by sismeddetl.IT_CODE "
            sSqlStr = sSqlStr & "order by sismeddetl.IT_CODE "
            _cmd.CommandText = sSqlStr
            Using dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(dr)
            End Using
            _oleDbCon.Close()
            Return _dt
        Catch ex As Exception
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Authorizes detail lines one DTO at a time. For each DTO it marks the detail row and sets its
    ''' authority and supplier codes, writes an APPLOG row recording the supplier before and after,
    ''' then marks the indent header. All statements share one transaction, so a failure on any DTO
    ''' rolls back the whole list and returns False. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function saveindentauthorize(ByVal ListIndentAut As List(Of IndentAuthorizeDto)) As Boolean
        Dim myTrans As OleDbTransaction
        Dim tmpSetting As New AppSettings
        Dim _oleDbCon As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim oclsfun As New ClassDbFunctions
        Dim sSqlStr As String = ""
        Try
            sClinicalUser = tmpSetting.GetClinicalUser()
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            ' While a local transaction is open on the connection, each command run on it must
            ' carry that transaction. It is attached once here and reused by every statement in
            ' the loop.
            myTrans = _oleDbCon.BeginTransaction()
            _cmd.Transaction = myTrans
            For Each dto As IndentAuthorizeDto In ListIndentAut
                ' The detail row is matched on indent serial, item code and item serial together.
                ' Only these three keys single out one line.
                sSqlStr = " UPDATE INDENTDETL SET INC_MARK = 'Y', DA_CODE = '" & SqlText(dto.dacode) & "', SU_CODE = '" & SqlText(dto.sucode) & "'  "
                sSqlStr = sSqlStr & "WHERE INC_SLNO = '" & SqlText(dto.incslno) & "' AND IT_CODE = '" & SqlText(dto.itcode) & "' AND ITN_SLNO = '" & SqlText(dto.itnslno) & "'  "
                _cmd.CommandText = sSqlStr
                _cmd.ExecuteNonQuery()

                ' The audit row stores the item name with the supplier before the change as
                ' APC_BEFORE and with the supplier after as APC_AFTER, using action 'M'. The
                ' indent number is written as both the document number and PT_NO.
                sSqlStr = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , "
                sSqlStr = sSqlStr & " APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE , apc_mhcode , apc_machine , apc_osuser , apc_modulefrom ) "
                ' apddocdate is cut to its date part and formatted as dd/MM/yyyy with the
                ' invariant culture. This keeps the day and month order matching the to_date mask
                ' whatever the thread culture is.
                sSqlStr = sSqlStr & " VALUES ( 'PS' , SYSDATE , '" & SqlText(dto.inno) & "' , TO_DATE ('" & dto.apddocdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') , 'INDENT AUTHORIZATION' , 'Item : " & SqlText(dto.itemname) & " Supplier:  " & SqlText(dto.supbefore) & "' , "
                sSqlStr = sSqlStr & "  'M' , 'Item : " & SqlText(dto.itemname) & " Supplier:  " & SqlText(dto.supafter) & "' , '" & SqlText(dto.inno) & "' , '" & SqlText(dto.uscode) & "' , '" & SqlText(dto.crtuscode) & "' , '" & SqlText(dto.mhcode) & "' , '" & SqlText(dto.apcmachine) & "' , '" & SqlText(dto.apcosuser) & "' , 'PS' )  "
                _cmd.CommandText = sSqlStr
                _cmd.ExecuteNonQuery()

                ' The header update runs once per DTO. Several DTOs for the same indent therefore
                ' set the same header flag repeatedly, and the result is the same.
                sSqlStr = " update indentmast set inc_mark ='Y' where inc_slno ='" & SqlText(dto.incslno) & "'"
                _cmd.CommandText = sSqlStr
                _cmd.ExecuteNonQuery()

            Next
            myTrans.Commit()
            _oleDbCon.Close()
            Return True
        Catch ex As Exception
            ' myTrans is still Nothing if the failure came before BeginTransaction, for example
            ' while opening the connection. The check stops Rollback from being called on Nothing
            ' in that case.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function

    '*****************************************************************************************************
    'Creation Information               :Load the all indent details 
    '*****************************************************************************************************
    Public Function AuthorizeloadNew(ByVal ST_CODE As String, _
                                         Optional ByVal fromdate As Date = Nothing, _
                                         Optional ByVal todate As Date = Nothing, _
                                         Optional ByVal days As Integer = 0, _
                                         Optional ByVal medtype As String = "") As DataTable

        ' Lists one row for each uncancelled indent header of store ST_CODE whose IND_DATE falls
        ' between fromdate and todate as whole days, newest serial first. Headers are listed
        ' whether or not they are already marked. The user name, authority, medicine type and
        ' outlet text come from correlated lookups, converted with initcap.
        Dim tmpSetting As New AppSettings
        Dim _oleDbCon As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim _dt As New DataTable
        Dim sSqlStr As String = ""
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            sSqlStr = "SELECT INDENTMAST.INC_SLNO, "
            sSqlStr = sSqlStr & "  INDENTMAST.IN_NO, "
            ' Po_No and QU_NO each take the first detail row the database returns for the header.
            ' When lines carry different values only one appears, and a header with no detail
            ' lines gets null.
            sSqlStr = sSqlStr & "(SELECT Po_No "
            sSqlStr = sSqlStr & "FROM Indentdetl "
            sSqlStr = sSqlStr & "WHERE Indentmast.Inc_Slno=Indentdetl.Inc_Slno "
            sSqlStr = sSqlStr & "AND rownum               =1 "
            sSqlStr = sSqlStr & ")Po_No,"
            sSqlStr = sSqlStr & "  INDENTMAST.IND_DATE, "
            sSqlStr = sSqlStr & "  Indentmast.Ou_Code, "
            sSqlStr = sSqlStr & "   (select  QU_NO from indentdetl where Indentmast.Inc_Slno=indentdetl.Inc_Slno and rownum=1)QU_NO, "
            sSqlStr = sSqlStr & "  0 Cons, "
            sSqlStr = sSqlStr & "  INDENTMAST.US_CODE, "
            sSqlStr = sSqlStr & "  (SELECT initcap(USC_NAME) FROM users WHERE users.us_code=INDENTMAST.US_CODE "
            sSqlStr = sSqlStr & "  ) Username, "
            ' DAC_DESC stays null when the header has no DA_CODE.
            sSqlStr = sSqlStr & "     (select DISCOUNTAUTHORITY.DAC_DESC from DISCOUNTAUTHORITY where DISCOUNTAUTHORITY.DA_CODE=INDENTMAST.da_code and INDENTMAST.da_code is not null)DAC_DESC,  "
            sSqlStr = sSqlStr & "  (SELECT initcap(MTC_DESC) "
            sSqlStr = sSqlStr & "  FROM medtype "
            sSqlStr = sSqlStr & "  WHERE medtype.mt_code=INDENTMAST.INC_MTCODE "
            sSqlStr = sSqlStr & "  )meditype, "
            sSqlStr = sSqlStr & "  (SELECT initcap(OUTLET.OUC_DESC) "
            sSqlStr = sSqlStr & "  FROM OUTLET "
            sSqlStr = sSqlStr & "  WHERE OUTLET.OU_CODE = INDENTMAST.OU_CODE "
            sSqlStr = sSqlStr & "  ) OUC_DESC, "
            ' Null rerequest and mark flags are reported as 'N', so callers only see 'Y' or 'N'.
            sSqlStr = sSqlStr & "  NVL(INC_REREQUEST,'N')INC_REREQUEST,  NVL(INC_MARK,'N')INC_MARK, "
            sSqlStr = sSqlStr & "  IND_SALETO, "
            sSqlStr = sSqlStr & "  IND_SALEFROM, "
            sSqlStr = sSqlStr & "  INN_ORDERFORDAY,INC_REMARK "
            sSqlStr = sSqlStr & "FROM Indentmast "
            sSqlStr = sSqlStr & "WHERE NVL (INDENTMAST.INC_CANCEL, 'N') = 'N' "
            ' A blank medtype adds no type filter, so all medicine types are listed.
            If medtype <> "" Then
                sSqlStr = sSqlStr & "   and INDENTMAST.INC_MTCODE='" & SqlText(medtype.Trim) & "'"
            End If
            ' A Date left at Nothing formats as 01/01/0001, so an omitted todate returns no rows.
            sSqlStr = sSqlStr & "    AND  ( INDENTMAST.IND_DATE >= to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss' ) ) and    "
            sSqlStr = sSqlStr & "      ( INDENTMAST.IND_DATE <= to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss' ) )    "
            sSqlStr = sSqlStr & "  AND INDENTMAST.ST_CODE                 = '" & SqlText(ST_CODE.Trim) & "' "
            sSqlStr = sSqlStr & "   ORDER BY "
            sSqlStr = sSqlStr & "  INDENTMAST.INC_SLNO DESC  "
            _cmd.CommandText = sSqlStr
            Using dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(dr)
            End Using
            _oleDbCon.Close()
            Return _dt
        Catch ex As Exception
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail lines of one or more indent serials with stock, supplier, tax and value
    ''' columns. InCode may be a comma-separated list of serials. status "Y" keeps only marked
    ''' headers, and sFrom "PO" drops lines that have neither an ordered nor a free quantity. The
    ''' query wraps an inner SELECT so that the outer one can use computed inner columns such as
    ''' Pu_Slno, Tax_Offer, Medtax and Value by their aliases.
    ''' </summary>
    Public Function GetIndentPreparationDetailsForAuth(ByVal InCode As String, Optional ByVal status As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim _cmd As New OleDbCommand, tmpSetting As AppSettings, _oleDbCon As OleDbConnection, sSqlStr As String = "", _dt As New DataTable
        _oleDbCon = New OleDbConnection
        tmpSetting = New AppSettings()
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            If InCode <> "" Then
                ' Quotes are doubled first, then each comma becomes ',' so the list fits inside
                ' IN('...'). Example: 'A1,B2' becomes A1','B2, giving IN('A1','B2'). Spaces after
                ' the commas are kept and become part of each value.
                InCode = SqlText(InCode).Replace(",", "','")
            End If

            sSqlStr = "SELECT Sl, "
            sSqlStr = sSqlStr & "  INC_SLNO, "
            sSqlStr = sSqlStr & "  IN_NO, "
            sSqlStr = sSqlStr & "  INN_STQOH, "
            sSqlStr = sSqlStr & "  Cmc_Desc, "
            sSqlStr = sSqlStr & "  Mfc_Desc, "
            sSqlStr = sSqlStr & "  doc_name, "
            sSqlStr = sSqlStr & "  INN_PHQOH, "
            sSqlStr = sSqlStr & "  Free_Qty, "
            sSqlStr = sSqlStr & "  countnos, "
            sSqlStr = sSqlStr & "  saleqty, "
            sSqlStr = sSqlStr & "  DO_CODE, "
            sSqlStr = sSqlStr & "  Itemcode, "
            sSqlStr = sSqlStr & "  Quantity, "
            sSqlStr = sSqlStr & "  Value, "
            sSqlStr = sSqlStr & "  ""Date"", "
            sSqlStr = sSqlStr & "  ST_CODE, "
            sSqlStr = sSqlStr & "  UN_CODE, "
            sSqlStr = sSqlStr & "  Item, "
            sSqlStr = sSqlStr & "  ITN_STRIP, "
            sSqlStr = sSqlStr & "  Inc_Mark, "
            ' Supcode and Supplier come from the purchase whose serial the inner query found as
            ' Pu_Slno, the highest purchase serial recorded for this item. If that purchase lists
            ' several suppliers for the item, the maximum is taken. An item with no purchase gets
            ' null.
            sSqlStr = sSqlStr & "  (Select Max(Distinct Supplier.Su_Code) From Supplier,Purdetl Where Supplier.Su_Code = Purdetl.Su_Code And Purdetl.It_Code = Itemcode And Purdetl.Puc_Slno = Pu_Slno) Supcode, "
            sSqlStr = sSqlStr & "  (Select Max(Distinct Supplier.Suc_Name) From Supplier,Purdetl Where Supplier.Su_Code = Purdetl.Su_Code And Purdetl.It_Code = Itemcode And Purdetl.Puc_Slno = Pu_Slno) Supplier, "
            sSqlStr = sSqlStr & "  Unit, "
            sSqlStr = sSqlStr & "  INN_ORDQTY, "
            sSqlStr = sSqlStr & "  ITN_SLNO, "
            sSqlStr = sSqlStr & "  Itn_Prate, "
            sSqlStr = sSqlStr & "  inc_mhcode , "
            sSqlStr = sSqlStr & "  Saved, "
            sSqlStr = sSqlStr & "  Removed, "
            sSqlStr = sSqlStr & "  QU_NO, "
            sSqlStr = sSqlStr & "  Loc_stock, "
            sSqlStr = sSqlStr & "  Store_Stk , "
            sSqlStr = sSqlStr & "  Tax_Offer, "
            sSqlStr = sSqlStr & "  Medtax, "
            ' Each of the four tax columns uses the item-offer tax code (Tax_Offer) when one
            ' exists for this item, supplier and head office, and otherwise the item's own tax
            ' code (Medtax). If the chosen code has no Tax row, the column is null.
            sSqlStr = sSqlStr & "  CASE "
            sSqlStr = sSqlStr & "    WHEN Tax_Offer IS NOT NULL "
            sSqlStr = sSqlStr & "    THEN "
            sSqlStr = sSqlStr & "      (SELECT Tx_Code FROM Tax WHERE Tax.Tx_Code=Tax_Offer "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "    ELSE "
            sSqlStr = sSqlStr & "      (SELECT Tx_Code FROM Tax WHERE Tax.Tx_Code=Medtax "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "  END AS tx_code, "
            sSqlStr = sSqlStr & "  CASE "
            sSqlStr = sSqlStr & "    WHEN Tax_Offer IS NOT NULL "
            sSqlStr = sSqlStr & "    THEN "
            sSqlStr = sSqlStr & "      (SELECT Txn_Mrpper FROM Tax WHERE Tax.Tx_Code=Tax_Offer "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "    ELSE "
            sSqlStr = sSqlStr & "      (SELECT Txn_Mrpper FROM Tax WHERE Tax.Tx_Code=Medtax "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "  END AS Txn_Mrpper, "
            sSqlStr = sSqlStr & "  CASE "
            sSqlStr = sSqlStr & "    WHEN Tax_Offer IS NOT NULL "
            sSqlStr = sSqlStr & "    THEN "
            sSqlStr = sSqlStr & "      (SELECT TXN_PURPER FROM Tax WHERE Tax.Tx_Code=Tax_Offer "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "    ELSE "
            sSqlStr = sSqlStr & "      (SELECT Txn_Purper FROM Tax WHERE Tax.Tx_Code=Medtax "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "  END AS Txn_Purper, "
            sSqlStr = sSqlStr & "  CASE "
            sSqlStr = sSqlStr & "    WHEN Tax_Offer IS NOT NULL "
            sSqlStr = sSqlStr & "    THEN "
            sSqlStr = sSqlStr & "      (SELECT TXC_FREEQTYTAX FROM Tax WHERE Tax.Tx_Code=Tax_Offer "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "    ELSE "
            sSqlStr = sSqlStr & "      (SELECT TXC_FREEQTYTAX FROM Tax WHERE Tax.Tx_Code=Medtax "
            sSqlStr = sSqlStr & "      ) "
            sSqlStr = sSqlStr & "  END AS TXC_FREEQTYTAX, "

            ' ActAmt takes the line discount off Value. Example: Value 200 with INN_DISPER 10
            ' gives 200 - 200*10/100 = 180. A null discount counts as 0, and a null Value yields
            ' 0.
            sSqlStr = sSqlStr & "   ITN_REMINLVL,  ITN_REMEDLVL,  ITN_REMAXLVL,  ITN_REORDERQTY,INN_QOH,INN_DISPER,INN_ORIGINALMRP,NVL((Value-((Value* nvl(INN_DISPER,0))/100)),0) ActAmt "
            sSqlStr = sSqlStr & "FROM"
            ' Sl is the ROWNUM assigned in the inner query before the outer ORDER BY. It therefore
            ' numbers rows in retrieval order, not in the final sorted order.
            sSqlStr = sSqlStr & "  (SELECT rownum Sl,INDENTDETL.INC_SLNO,indentmast.IN_NO,NVL(INDENTDETL.INN_STQOH,0)INN_STQOH,NVL(INN_QOH,0)INN_QOH,Medgencomb.Cmc_Desc,initcap(Medmanuf.Mfc_Desc)Mfc_Desc,initcap(doctor.doc_name)doc_name, "
            ' countnos counts every detail line of the same indent, including lines that the
            ' filters below leave out of this result.
            sSqlStr = sSqlStr & "    NVL(INDENTDETL.INN_PHQOH,0)INN_PHQOH,NVL(INDENTDETL.INN_FREE,0)Free_qty,(select count(*) from INDENTDETL IND where IND.INC_SLNO=INDENTDETL.INC_SLNO)countnos,  "
            sSqlStr = sSqlStr & "    NVL(INDENTDETL.INN_SALEQTY,0)saleqty,INDENTDETL.INC_DOCODE DO_CODE,  "
            sSqlStr = sSqlStr & "         INDENTDETL.IT_CODE Itemcode, "
            sSqlStr = sSqlStr & "         INDENTDETL.INN_QTY Quantity, "
            sSqlStr = sSqlStr & "         (INDENTDETL.INN_QTY*INDENTDETL.inn_rate) Value, "
            sSqlStr = sSqlStr & "         INDENTDETL.IND_DATE ""Date"", "
            sSqlStr = sSqlStr & "         INDENTDETL.ST_CODE, "
            sSqlStr = sSqlStr & "         MEDDESC.UN_CODE, "
            sSqlStr = sSqlStr & "  NVL(PSTMEDDETL.ITN_REMINLVL,0) ITN_REMINLVL, NVL(PSTMEDDETL.ITN_REMEDLVL,0) ITN_REMEDLVL, NVL(PSTMEDDETL.ITN_REMAXLVL,0) ITN_REMAXLVL, NVL(PSTMEDDETL.ITN_REORDERQTY,0) ITN_REORDERQTY,  "
            sSqlStr = sSqlStr & "         MEDDESC.itc_desc Item,MEDDESC.ITN_STRIP, "
            sSqlStr = sSqlStr & "         NVL(INDENTDETL.INC_MARK,'N')INC_MARK, "
            sSqlStr = sSqlStr & " (Select Max(Puc_Slno) From Purdetl,Supplier Where Purdetl.It_Code = Meddesc.It_Code And Purdetl.Su_Code = Supplier.Su_Code) Pu_Slno, "
            sSqlStr = sSqlStr & "       (SELECT UOM.UNC_ALIAS "
            sSqlStr = sSqlStr & "          FROM uom "
            sSqlStr = sSqlStr & "         WHERE UOM.UN_CODE = MEDDESC.UN_CODE) "
            sSqlStr = sSqlStr & "          Unit, "
            sSqlStr = sSqlStr & "         INDENTDETL.INN_ORDQTY, "
            sSqlStr = sSqlStr & "         INDENTDETL.ITN_SLNO, "
            ' Indents of type 'S' take the rate from MEDDESC.itn_lprate, using 0 when it is null.
            ' All other indents use the line's own inn_rate.
            sSqlStr = sSqlStr & "    CASE "
            sSqlStr = sSqlStr & "      WHEN indentmast.inc_type='S' "
            sSqlStr = sSqlStr & "      THEN "
            sSqlStr = sSqlStr & "        (SELECT NVL(meddesc.itn_lprate,0) "
            sSqlStr = sSqlStr & "        FROM meddesc "
            sSqlStr = sSqlStr & "        WHERE indentdetl.it_code=meddesc.it_code "
            sSqlStr = sSqlStr & "        ) "
            sSqlStr = sSqlStr & "      ELSE (INDENTDETL.inn_rate) "
            sSqlStr = sSqlStr & "    END AS Itn_Prate, "
            sSqlStr = sSqlStr & "         INDENTDETL.inc_mhcode ,1 Saved,0 Removed,INDENTDETL.QU_NO,"
            ' Loc_stock applies the same units-dot-loose formula used in Authorizeload, but to
            ' PHAMEDSTOCK quantities. The join to pharmacy means only stock held at outlets listed
            ' in the pharmacy table is counted.
            sSqlStr = sSqlStr & "NVL((SELECT NVL( "
            sSqlStr = sSqlStr & "  CASE "
            sSqlStr = sSqlStr & "    WHEN MAX(M.ITC_BREAKABLE)      ='Y' "
            sSqlStr = sSqlStr & "    AND SUM(NVL(M.ITN_BREAKQTY,0)) > 0 "
            sSqlStr = sSqlStr & "    THEN TRUNC(((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)))/ MAX(NVL(M.ITN_BREAKQTY,0))) "
            sSqlStr = sSqlStr & "      || '.' "
            sSqlStr = sSqlStr & "      || mod((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)), MAX(NVL(M.ITN_BREAKQTY,0))) "
            sSqlStr = sSqlStr & "    ELSE TO_CHAR(SUM(PHAMEDSTOCK.ITN_QTY)) "
            sSqlStr = sSqlStr & "  END,0) "
            sSqlStr = sSqlStr & "FROM PHAMEDSTOCK, "
            sSqlStr = sSqlStr & "  MEDDESC M, pharmacy "
            sSqlStr = sSqlStr & "WHERE INDENTDETL.it_code   =PHAMEDSTOCK.it_code "
            sSqlStr = sSqlStr & "AND M.it_code              =PHAMEDSTOCK.it_code "
            sSqlStr = sSqlStr & "AND pharmacy.ou_code       =PHAMEDSTOCK.ou_code "
            sSqlStr = sSqlStr & "AND PHAMEDSTOCK.phc_mhcode ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            sSqlStr = sSqlStr & "),0)Loc_stock, "
            ' store_stk sums PSTMEDSTOCK quantity for the item across the session's head office,
            ' with 0 when there is none.
            sSqlStr = sSqlStr & "NVL((SELECT NVL(SUM(PSTMEDSTOCK.ITN_QTY),0) "
            sSqlStr = sSqlStr & "FROM PSTMEDSTOCK "
            sSqlStr = sSqlStr & "WHERE PSTMEDSTOCK.it_code =INDENTDETL.it_code "
            sSqlStr = sSqlStr & "AND PSTMEDSTOCK.psc_mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            sSqlStr = sSqlStr & "),0)store_stk, "
            sSqlStr = sSqlStr & "(SELECT Itemofferdetl.Tx_Code "
            sSqlStr = sSqlStr & "FROM Itemofferdetl "
            sSqlStr = sSqlStr & "WHERE Itemofferdetl.It_Code=Indentdetl.It_Code "
            sSqlStr = sSqlStr & "AND Itemofferdetl.Su_Code  =Indentdetl.Su_Code "
            sSqlStr = sSqlStr & "AND Itemofferdetl.Mh_Code  ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            sSqlStr = sSqlStr & ")Tax_Offer, Meddesc.Tx_Code medtax, nvl(INDENTDETL.INN_DISPER,0) INN_DISPER,nvl(INDENTDETL.INN_ORIGINALMRP,0) INN_ORIGINALMRP "
            sSqlStr = sSqlStr & "    FROM INDENTDETL, MEDDESC ,medgencomb,Medmanuf,doctor,indentmast ,PSTMEDDETL "
            ' The join to PSTMEDDETL on item and store is an inner join, so a line is dropped when
            ' its store has no stock record for the item. The generic combination, manufacturer
            ' and doctor joins are outer joins (+), so missing rows there only leave those columns
            ' null.
            sSqlStr = sSqlStr & "   WHERE (INDENTDETL.INC_SLNO IN('" & InCode & "')) and indentmast.Inc_Slno=Indentdetl.Inc_Slno "
            sSqlStr = sSqlStr & "         AND (MEDDESC.IT_CODE = INDENTDETL.IT_CODE) and NVL (INDENTMAST.INC_CANCEL, 'N') = 'N'"
            ' status must be exactly "Y" to add the marked-header filter; any other value lists
            ' marked and unmarked indents alike.
            If status = "Y" Then
                sSqlStr = sSqlStr & " and NVL (INDENTMAST.INC_MARK, 'N') = 'Y' "
            End If
            sSqlStr = sSqlStr & "  And Medgencomb.Cm_Code(+)         =Meddesc.Cm_Code"
            sSqlStr = sSqlStr & " And Medmanuf.Mf_Code(+)           =Meddesc.Mf_Code "
            sSqlStr = sSqlStr & " and INDENTDETL.IT_CODE=PSTMEDDETL.IT_CODE"
            sSqlStr = sSqlStr & "  and INDENTDETL.ST_CODE=PSTMEDDETL.ST_CODE "
            If sFrom = "PO" Then
                sSqlStr = sSqlStr & "And   (Nvl(Indentdetl.Inn_Qty,0) > 0 Or Nvl(Indentdetl.Inn_Free,0) >0) "
            End If
            ' The closing parenthesis ends the inner query. The ORDER BY that follows sorts on the
            ' inner aliases INC_SLNO and Item.
            sSqlStr = sSqlStr & " and doctor.do_code(+)=INDENTDETL.INC_DOCODE)    "
            sSqlStr = sSqlStr & "   ORDER BY INC_SLNO DESC,Item ASC "
            _cmd.CommandText = sSqlStr
            Using dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function

    '*****************************************************************************************************
    '*Creation Information               : Save  IndentAuthorize    
    '*****************************************************************************************************
    Public Function saveindentauthorizeNew(ByVal ListIndentAut As List(Of IndentAuthorizeDto)) As Boolean
        ' Authorizes whole indents. For each DTO it marks the header and gives it the DTO's
        ' authority code. Each detail DTO then either updates its matching line's supplier,
        ' quantities and rate and marks it, or, when Removed is True, deletes that line.
        ' Everything shares one transaction, so any error rolls back every DTO and returns False.
        ' Unlike saveindentauthorize, this method writes no APPLOG row.
        Dim myTrans As OleDbTransaction
        Dim tmpSetting As New AppSettings
        Dim _oleDbCon As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim oclsfun As New ClassDbFunctions
        Dim sSqlStr As String = ""
        Try
            sClinicalUser = tmpSetting.GetClinicalUser()
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            myTrans = _oleDbCon.BeginTransaction()
            _cmd.Transaction = myTrans
            For Each dto As IndentAuthorizeDto In ListIndentAut
                '*****For Update the indent mark 
                sSqlStr = " update indentmast set inc_mark ='Y',DA_CODE = '" & SqlText(dto.dacode) & "' where inc_slno ='" & SqlText(dto.incslno) & "'"
                _cmd.CommandText = sSqlStr
                _cmd.ExecuteNonQuery()
                '***** End update indent mark ********************
                '*****For Update the indent Detail mark 
                For Each detailDto As IndentAuthorizeDetailDTO In dto.LisDetial
                    If detailDto.Removed = False Then
                        sSqlStr = " UPDATE INDENTDETL SET INC_MARK = 'Y', DA_CODE = '" & SqlText(dto.dacode) & "', SU_CODE = '" & SqlText(detailDto.sucode) & "',  "
                        sSqlStr = sSqlStr & " INN_QTY = '" & SqlText(detailDto.INN_QTY) & "',INN_FREE = '" & SqlText(detailDto.INN_FREE) & "',INN_SALEQTY = '" & SqlText(detailDto.INN_SALEQTY) & "',INN_RATE = '" & SqlText(detailDto.INN_RATE) & "'  "
                        sSqlStr = sSqlStr & "   WHERE INC_SLNO = '" & SqlText(dto.incslno) & "' AND IT_CODE = '" & SqlText(detailDto.itcode) & "' AND ITN_SLNO = '" & SqlText(detailDto.itnslno) & "'  "
                        _cmd.CommandText = sSqlStr
                        _cmd.ExecuteNonQuery()
                    Else
                        ' The delete uses the same three keys as the update, so a removed entry
                        ' deletes only its own line and leaves the header in place.
                        sSqlStr = "   DELETE FROM INDENTDETL"
                        sSqlStr = sSqlStr & "          WHERE ""INC_SLNO"" = '" & SqlText(dto.incslno) & "' AND ""IT_CODE"" = '" & SqlText(detailDto.itcode) & "' and ITN_SLNO='" & SqlText(detailDto.itnslno) & "'  "
                        _cmd.CommandText = sSqlStr
                        _cmd.ExecuteNonQuery()
                    End If

                Next

            Next
            myTrans.Commit()
            _oleDbCon.Close()
            Return True
        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function
#Region "CAS-16889-T0B0V6"
    ''' <summary>
    ''' Returns the detail lines of every indent of store ST_CODE dated from fromdate to todate,
    ''' with stock, supplier and pack columns. There is no cancel or mark filter here. The supplier
    ''' is the one already stored on the line rather than one looked up from purchases, and
    ''' Itn_Prate is the line's own inn_rate.
    ''' </summary>
    Public Function GetPORequestData(ByVal ST_CODE As String, _
                                        Optional ByVal fromdate As Date = Nothing, _
                                        Optional ByVal todate As Date = Nothing, _
                                         Optional ByVal medtype As String = "") As DataTable
        Dim _cmd As New OleDbCommand, tmpSetting As AppSettings, _oleDbCon As OleDbConnection, sSqlStr As String = "", _dt As New DataTable
        _oleDbCon = New OleDbConnection
        tmpSetting = New AppSettings()
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            sSqlStr = "  SELECT rownum Sl, INDENTDETL.INC_SLNO,indentmast.IN_NO,NVL(INDENTDETL.INN_STQOH,0)INN_STQOH,Medgencomb.Cmc_Desc,initcap(Medmanuf.Mfc_Desc)Mfc_Desc,initcap(doctor.doc_name)doc_name, "
            sSqlStr = sSqlStr & "    NVL(INDENTDETL.INN_PHQOH,0)INN_PHQOH,NVL(INDENTDETL.INN_FREE,0)Free_qty,(select count(*) from INDENTDETL IND where IND.INC_SLNO=INDENTDETL.INC_SLNO)countnos,  "
            sSqlStr = sSqlStr & "    NVL(INDENTDETL.INN_SALEQTY,0)saleqty,INDENTDETL.INC_DOCODE DO_CODE,  "
            sSqlStr = sSqlStr & "         INDENTDETL.IT_CODE Itemcode, "
            sSqlStr = sSqlStr & "         INDENTDETL.INN_QTY Quantity, "
            sSqlStr = sSqlStr & "         (INDENTDETL.INN_QTY*INDENTDETL.inn_rate) Value, "
            sSqlStr = sSqlStr & "         INDENTDETL.IND_DATE ""Date"", "
            sSqlStr = sSqlStr & "         INDENTDETL.ST_CODE, "
            sSqlStr = sSqlStr & "         MEDDESC.UN_CODE, "
            sSqlStr = sSqlStr & "         MEDDESC.itc_desc Item,MEDDESC.ITN_STRIP, "
            sSqlStr = sSqlStr & "         NVL(INDENTDETL.INC_MARK,'N')INC_MARK, "
            sSqlStr = sSqlStr & "         nvl(SU_CODE,'') supcode,nvl((SELECT SUPPLIER.SUC_NAME  FROM SUPPLIER WHERE SUPPLIER.su_code=INDENTDETL.su_code),'') Supplier, "
            sSqlStr = sSqlStr & "       (SELECT UOM.UNC_ALIAS "
            sSqlStr = sSqlStr & "          FROM uom "
            sSqlStr = sSqlStr & "         WHERE UOM.UN_CODE = MEDDESC.UN_CODE) "
            sSqlStr = sSqlStr & "          Unit, "
            sSqlStr = sSqlStr & "         INDENTDETL.INN_ORDQTY, "
            sSqlStr = sSqlStr & "         INDENTDETL.ITN_SLNO, "
            sSqlStr = sSqlStr & "         INDENTDETL.inn_rate Itn_Prate, "
            sSqlStr = sSqlStr & "   NVL(PSTMEDDETL.ITN_REMINLVL,0) ITN_REMINLVL, NVL(PSTMEDDETL.ITN_REMEDLVL,0) ITN_REMEDLVL, NVL(PSTMEDDETL.ITN_REMAXLVL,0) ITN_REMAXLVL, NVL(PSTMEDDETL.ITN_REORDERQTY,0) ITN_REORDERQTY, NVL(INDENTDETL.INN_QOH ,0) INN_QOH, "
            sSqlStr = sSqlStr & "         INDENTDETL.inc_mhcode ,1 Saved,0 Removed,INDENTDETL.QU_NO,"
            sSqlStr = sSqlStr & "  (SELECT initcap(mtc_desc) from medtype where medtype.mt_code=INDENTMAST.INC_MTCODE)mtc_desc, "
            sSqlStr = sSqlStr & "NVL((SELECT NVL( "
            sSqlStr = sSqlStr & "  CASE "
            sSqlStr = sSqlStr & "    WHEN MAX(M.ITC_BREAKABLE)      ='Y' "
            sSqlStr = sSqlStr & "    AND SUM(NVL(M.ITN_BREAKQTY,0)) > 0 "
            sSqlStr = sSqlStr & "    THEN TRUNC(((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)))/ MAX(NVL(M.ITN_BREAKQTY,0))) "
            sSqlStr = sSqlStr & "      || '.' "
            sSqlStr = sSqlStr & "      || mod((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)), MAX(NVL(M.ITN_BREAKQTY,0))) "
            sSqlStr = sSqlStr & "    ELSE TO_CHAR(SUM(PHAMEDSTOCK.ITN_QTY)) "
            sSqlStr = sSqlStr & "  END,0) "
            sSqlStr = sSqlStr & "FROM PHAMEDSTOCK, "
            sSqlStr = sSqlStr & "  MEDDESC M "
            sSqlStr = sSqlStr & "WHERE INDENTDETL.it_code   =PHAMEDSTOCK.it_code "
            sSqlStr = sSqlStr & "AND M.it_code              =PHAMEDSTOCK.it_code "
            sSqlStr = sSqlStr & "AND PHAMEDSTOCK.phc_mhcode ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            sSqlStr = sSqlStr & "),0)Loc_stock, "
            sSqlStr = sSqlStr & "NVL((SELECT NVL(SUM(PSTMEDSTOCK.ITN_QTY),0) "
            sSqlStr = sSqlStr & "FROM PSTMEDSTOCK "
            sSqlStr = sSqlStr & "WHERE PSTMEDSTOCK.it_code =INDENTDETL.it_code "
            sSqlStr = sSqlStr & "AND PSTMEDSTOCK.psc_mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            sSqlStr = sSqlStr & "),0)store_stk ,"
            ' DECODE turns a null or zero strip or pack size into 1 and passes other sizes through
            ' unchanged, so ITN_STRIP 10 stays 10 and a null becomes 1. This ITN_STRIP shares its
            ' name with the raw MEDDESC.ITN_STRIP selected earlier.
            sSqlStr = sSqlStr & "  DECODE(NVL(MEDDESC.ITN_STRIP,0),0,1,MEDDESC.ITN_STRIP) ITN_STRIP, DECODE(NVL(MEDDESC.ITN_PACK,0),0,1,MEDDESC.ITN_PACK) ITN_PACK "
            sSqlStr = sSqlStr & "    FROM INDENTDETL, MEDDESC ,medgencomb,Medmanuf,doctor,indentmast,PSTMEDDETL  "
            sSqlStr = sSqlStr & "   WHERE  indentmast.Inc_Slno=Indentdetl.Inc_Slno "
            sSqlStr = sSqlStr & "         AND (MEDDESC.IT_CODE = INDENTDETL.IT_CODE) "
            sSqlStr = sSqlStr & "  And Medgencomb.Cm_Code(+)         =Meddesc.Cm_Code"
            sSqlStr = sSqlStr & " And Medmanuf.Mf_Code(+)           =Meddesc.Mf_Code "
            ' Both bounds are bare dates at midnight, with no time suffix as PORequestMastData
            ' uses. An IND_DATE on todate therefore matches only if its time part is midnight.
            sSqlStr = sSqlStr & "    AND  ( INDENTMAST.IND_DATE >= to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) ) and    "
            sSqlStr = sSqlStr & "      ( INDENTMAST.IND_DATE <= to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) )    "
            sSqlStr = sSqlStr & "  AND INDENTMAST.ST_CODE                 = '" & SqlText(ST_CODE.Trim) & "' "
            If medtype <> "" Then
                sSqlStr = sSqlStr & "   and INDENTMAST.INC_MTCODE='" & SqlText(medtype.Trim) & "'"
            End If
            sSqlStr = sSqlStr & " and doctor.do_code(+)=INDENTDETL.INC_DOCODE    "
            sSqlStr = sSqlStr & " and INDENTDETL.IT_CODE=PSTMEDDETL.IT_CODE"
            sSqlStr = sSqlStr & "  and INDENTDETL.ST_CODE=PSTMEDDETL.ST_CODE"

            ' Rows are grouped by indent serial, newest first, and item code ascending within each
            ' indent.
            sSqlStr = sSqlStr & "   ORDER BY INDENTDETL.INC_SLNO DESC,Itemcode ASC "
            _cmd.CommandText = sSqlStr
            Using dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function
#End Region


#Region "CAS-29999-T7N3M2"
    ''' <summary>
    ''' Returns at most one row: the most recent uncancelled purchase line for a single item code in
    ''' the session's head office, with its rate, free quantity, tax percentages and supplier.
    ''' ItemCodes is compared by equality, so it must hold exactly one code.
    ''' </summary>
    Public Function GetLastQtnforAutognrt(Optional ByVal ItemCodes As String = "") As DataTable
        Dim sSqlStr As String = "", _dtqot As New DataTable, tmpSetting As New AppSettings, _oleDbCon As New OleDbConnection, _cmd As New OleDbCommand
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            ' The ORDER BY sits in an inner query because ROWNUM is assigned before ORDER BY at
            ' the same level. Filtering rownum = 1 outside therefore picks the latest PUD_DATE.
            ' Lines with equal dates are chosen in whatever order the database returns them.
            sSqlStr = "SELECT * "
            sSqlStr = sSqlStr & " FROM "
            sSqlStr = sSqlStr & "  (SELECT purmast.pu_no, "
            sSqlStr = sSqlStr & "    PURDETL.pdn_rate, "
            sSqlStr = sSqlStr & "    PURDETL.pdn_free, "
            sSqlStr = sSqlStr & "    TAX.TXC_DESC, "
            sSqlStr = sSqlStr & "    NVL(TAX.TXN_PURPER, 0) TXN_PURPER, "
            sSqlStr = sSqlStr & "    NVL (TAX.TXN_MRPPER, 0) TXN_MRPPER, "
            sSqlStr = sSqlStr & "    TAX.TXC_FREEQTYTAX, "
            sSqlStr = sSqlStr & "    supplier.suc_name, "
            sSqlStr = sSqlStr & "    supplier.su_code, "
            sSqlStr = sSqlStr & "    purmast.PUD_DATE, "
            sSqlStr = sSqlStr & "    PURDETL.it_code "
            sSqlStr = sSqlStr & "  FROM purmast, "
            sSqlStr = sSqlStr & "    PURDETL, "
            sSqlStr = sSqlStr & "    TAX, "
            sSqlStr = sSqlStr & "    supplier "
            sSqlStr = sSqlStr & "  WHERE purmast.puc_slno            =PURDETL.puc_slno "
            sSqlStr = sSqlStr & "  AND NVL (PURDETL.PDC_CANCEL, 'N') = 'N' "
            sSqlStr = sSqlStr & "  AND PURDETL.puc_mhcode            ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "' "
            ' Tax and supplier are inner joins, so a purchase line whose tax code or supplier has
            ' no row is skipped and an older line may be returned instead.
            sSqlStr = sSqlStr & "  AND PURDETL.TX_CODE               =TAX.TX_CODE "
            sSqlStr = sSqlStr & "  AND supplier.su_code              =PURDETL.su_code "
            sSqlStr = sSqlStr & "  AND PURDETL.it_code                       = '" & SqlText(ItemCodes) & "' "
            sSqlStr = sSqlStr & "  ORDER BY purmast.PUD_DATE DESC "
            sSqlStr = sSqlStr & "  ) "
            sSqlStr = sSqlStr & " WHERE rownum =1 "
            _cmd.Connection = _oleDbCon
            _cmd.CommandText = sSqlStr
            Using odr As OleDbDataReader = _cmd.ExecuteReader()
                _dtqot.Load(odr)
            End Using
            Return _dtqot
        Catch ex As Exception
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _oleDbCon.Close()
            _oleDbCon.Dispose()
        End Try
    End Function
#End Region
#Region "CAS-32602-S3S2J7"
    ''' <summary>
    ''' Links quotations to indent lines in one transaction on the class-level connection and
    ''' command. For each entry the indent line gets the quotation number, supplier and rate and is
    ''' flagged INC_MARK_LV2 'Y'. Only if that update touched a row is an ORDERPREP row written with
    ''' stock levels, rates and the financial year. Any failure logs the error, rolls back every
    ''' entry and returns False.
    ''' </summary>
    Public Function SaveQuotationLinkingHospitalData(ByVal ListStoreQuotationLinking As List(Of Core.StoreQuotationLinking)) As Boolean
        Dim myTrans As OleDbTransaction
        Dim sFinancialYear As String
        Dim INCMARKLV2 As String
        Dim sSqlStr As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            myTrans = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = myTrans
            INCMARKLV2 = "Y"
            sFinancialYear = ""

            ' The financial year is looked up once for today's date before the loop, so every
            ' ORDERPREP row written by this call carries the same year.
            Dim colFinancialYear As New SettingsDAL()
            sFinancialYear = colFinancialYear.GetFinancialYear(DateTime.Now.Date)
            For Each StoreQuotationLinking As Core.StoreQuotationLinking In ListStoreQuotationLinking
                Dim oStoreQuotationLinking As Core.StoreQuotationLinking = (StoreQuotationLinking)
                sSqlStr = " UPDATE INDENTDETL "
                sSqlStr = sSqlStr & "   SET QU_NO = '" & SqlText(oStoreQuotationLinking.QU_NO.Trim) & "', "
                sSqlStr = sSqlStr & "       SU_CODE = '" & SqlText(oStoreQuotationLinking.SU_CODE.Trim) & "', "
                sSqlStr = sSqlStr & "       INN_RATE = '" & SqlText(oStoreQuotationLinking.INN_RATE) & "', "
                sSqlStr = sSqlStr & "       INC_MARK_LV2 = '" & INCMARKLV2 & "' "
                sSqlStr = sSqlStr & " WHERE INC_SLNO = '" & SqlText(oStoreQuotationLinking.INC_SLNO.Trim) & "' AND IT_CODE = '" & SqlText(oStoreQuotationLinking.IT_CODE.Trim) & "' AND ITN_SLNO = '" & SqlText(oStoreQuotationLinking.ITN_SLNO) & "' "
                _OleDbCommand.CommandText = sSqlStr
                Dim value As Integer
                ' ExecuteNonQuery returns the number of rows updated. Zero means no line matched
                ' the three keys, and the entry is skipped without any error or ORDERPREP row.
                value = _OleDbCommand.ExecuteNonQuery()
                If value > 0 Then
                    sSqlStr = " INSERT INTO ORDERPREP (IT_CODE, "
                    sSqlStr = sSqlStr & "                         PDN_RATE, "
                    sSqlStr = sSqlStr & "     ORN_QOH, "
                    sSqlStr = sSqlStr & "    ORN_PHQOH, "
                    sSqlStr = sSqlStr & "    ORN_MEDIUM, "
                    sSqlStr = sSqlStr & "   ORN_MINIMUM, "
                    sSqlStr = sSqlStr & "   ORN_MAXIMUM, "
                    sSqlStr = sSqlStr & "      ORN_REORDER,ORN_FREE, "
                    sSqlStr = sSqlStr & "                         SU_CODE, "
                    sSqlStr = sSqlStr & "                         MF_CODE, "
                    sSqlStr = sSqlStr & "                         OR_DATE, "
                    sSqlStr = sSqlStr & "                         IN_NO, "
                    sSqlStr = sSqlStr & "                         QU_NO, "
                    sSqlStr = sSqlStr & "                         ST_CODE, "
                    sSqlStr = sSqlStr & "                         ORN_MANUAL, "
                    sSqlStr = sSqlStr & "                         IND_FINYEAR, "
                    sSqlStr = sSqlStr & "                         INC_SLNO, "
                    sSqlStr = sSqlStr & "                         ITN_SLNO, "
                    sSqlStr = sSqlStr & "                         INC_POAUTHMARK, "
                    sSqlStr = sSqlStr & "                         ORC_MHCODE,ORN_DISPER) "

                    sSqlStr = sSqlStr & "     VALUES ('" & SqlText(oStoreQuotationLinking.IT_CODE.Trim) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.PDN_RATE) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ITN_QOH) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.PHA_STOCK) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ITN_REMEDLVL) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ITN_REMINLVL) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ITN_REMAXLVL) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ITN_REORDERQTY) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ORNfree) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.SU_CODE.Trim) & "', "
                    ' MF_CODE is always written as NULL here.
                    sSqlStr = sSqlStr & "             NULL, "
                    sSqlStr = sSqlStr & "             to_date('" & oStoreQuotationLinking.OR_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.IN_NO) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.QU_NO.Trim) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.StCode.Trim) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ORN_MANUAL) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(sFinancialYear.Trim) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.INC_SLNO.Trim) & "', "
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ITN_SLNO) & "', "
                    sSqlStr = sSqlStr & "             '" & INCMARKLV2 & "', "
                    ' DisPer is appended without quotes, so its string form goes directly into the
                    ' SQL as a numeric literal.
                    sSqlStr = sSqlStr & "             '" & SqlText(oStoreQuotationLinking.ORC_MHCODE.Trim) & "'," & oStoreQuotationLinking.DisPer & ") "

                    _OleDbCommand.CommandText = sSqlStr
                    _OleDbCommand.ExecuteNonQuery()
                    ' When the ordered quantity exceeds the indent quantity, a new marked line is
                    ' added for the difference. Example: InnQty 30 and OrderQty 50 add a line with
                    ' INN_QTY 30 and INN_ordqty 20. If OrderQty is equal to or below InnQty,
                    ' nothing is added.
                    If oStoreQuotationLinking.InnQty < oStoreQuotationLinking.OrderQty Then
                        Dim itslno As Object
                        ' The indent header row is locked until commit so the next serial is
                        ' read by one transaction at a time for the same indent.
                        sSqlStr = " SELECT INC_SLNO FROM INDENTMAST WHERE INC_SLNO = ? FOR UPDATE "
                        _OleDbCommand.CommandText = sSqlStr
                        ' OLE DB binds parameters by position to each ? marker, so the name passed
                        ' here is not used for matching.
                        _OleDbCommand.Parameters.AddWithValue("?", oStoreQuotationLinking.INC_SLNO)
                        _OleDbCommand.ExecuteScalar()
                        ' The command object is reused for the later literal-SQL statements.
                        ' Without this Clear, the leftover parameter would still be sent with
                        ' them.
                        _OleDbCommand.Parameters.Clear()
                        ' The new line serial is one above the highest existing ITN_SLNO for the
                        ' indent; existing serials 1 to 4 give 5. The header lock taken above is
                        ' held until commit.
                        sSqlStr = " SELECT MAX (itn_slno) + 1 "
                        sSqlStr = sSqlStr & "  FROM INDENTDETL "
                        sSqlStr = sSqlStr & " WHERE INC_SLNO = '" & SqlText(oStoreQuotationLinking.INC_SLNO) & "' "
                        _OleDbCommand.CommandText = sSqlStr
                        itslno = _OleDbCommand.ExecuteScalar

                        sSqlStr = " INSERT INTO INDENTDETL (INC_SLNO, "
                        sSqlStr = sSqlStr & "                        IT_CODE, "
                        sSqlStr = sSqlStr & "                        INN_QTY, "
                        sSqlStr = sSqlStr & "                        IND_DATE, "
                        sSqlStr = sSqlStr & "                        ST_CODE, "
                        sSqlStr = sSqlStr & "                        INC_MARK, "
                        sSqlStr = sSqlStr & "                        INN_ordqty, "
                        sSqlStr = sSqlStr & "                        itn_slno, "
                        sSqlStr = sSqlStr & "                        inc_mhcode, "
                        sSqlStr = sSqlStr & "                        INC_MARK_LV2) "
                        sSqlStr = sSqlStr & "     VALUES ( "
                        sSqlStr = sSqlStr & " '" & SqlText(oStoreQuotationLinking.INC_SLNO) & "',"
                        sSqlStr = sSqlStr & " '" & SqlText(oStoreQuotationLinking.IT_CODE.Trim) & "',"
                        sSqlStr = sSqlStr & " '" & SqlText(oStoreQuotationLinking.InnQty) & "',"
                        sSqlStr = sSqlStr & " to_date('" & oStoreQuotationLinking.IndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sSqlStr = sSqlStr & " '" & SqlText(oStoreQuotationLinking.StCode.Trim) & "',"
                        sSqlStr = sSqlStr & " 'Y',"
                        sSqlStr = sSqlStr & " '" & SqlText(oStoreQuotationLinking.OrderQty - oStoreQuotationLinking.InnQty) & "',"
                        sSqlStr = sSqlStr & " '" & SqlText(itslno) & "',"
                        sSqlStr = sSqlStr & " '" & SqlText(oStoreQuotationLinking.ORC_MHCODE) & "',"
                        sSqlStr = sSqlStr & " '" & INCMARKLV2 & "')"
                        _OleDbCommand.CommandText = sSqlStr
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                End If
            Next
            ' There is no Close before returning; Finally disposes the class-level connection,
            ' which closes it.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
#End Region
    ''' <summary>
    ''' Builds the same header listing as AuthorizeloadNew, including whole-day date bounds and the
    ''' optional medicine-type filter. It differs in two ways: it lists only uncancelled indents
    ''' already marked with INC_MARK 'Y', and it does not return INC_REMARK.
    ''' </summary>
    Public Function PORequestMastData(ByVal ST_CODE As String, _
                                       Optional ByVal fromdate As Date = Nothing, _
                                       Optional ByVal todate As Date = Nothing, _
                                        Optional ByVal days As Integer = 0, _
                                        Optional ByVal medtype As String = "") As DataTable

        Dim tmpSetting As New AppSettings
        Dim _oleDbCon As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim _dt As New DataTable
        Dim sSqlStr As String = ""
        Try
            _oleDbCon.ConnectionString = tmpSetting.GetConnectionString()
            _oleDbCon.Open()
            _cmd.Connection = _oleDbCon
            sSqlStr = "SELECT INDENTMAST.INC_SLNO, "
            sSqlStr = sSqlStr & "  INDENTMAST.IN_NO, "
            sSqlStr = sSqlStr & "(SELECT Po_No "
            sSqlStr = sSqlStr & "FROM Indentdetl "
            sSqlStr = sSqlStr & "WHERE Indentmast.Inc_Slno=Indentdetl.Inc_Slno "
            sSqlStr = sSqlStr & "AND rownum               =1 "
            sSqlStr = sSqlStr & ")Po_No,"
            sSqlStr = sSqlStr & "  INDENTMAST.IND_DATE, "
            sSqlStr = sSqlStr & "  Indentmast.Ou_Code, "
            sSqlStr = sSqlStr & "   (select  QU_NO from indentdetl where Indentmast.Inc_Slno=indentdetl.Inc_Slno and rownum=1)QU_NO, "
            sSqlStr = sSqlStr & "  0 Cons, "
            sSqlStr = sSqlStr & "  INDENTMAST.US_CODE, "
            sSqlStr = sSqlStr & "  (SELECT initcap(USC_NAME) FROM users WHERE users.us_code=INDENTMAST.US_CODE "
            sSqlStr = sSqlStr & "  ) Username, "
            sSqlStr = sSqlStr & "     (select DISCOUNTAUTHORITY.DAC_DESC from DISCOUNTAUTHORITY where DISCOUNTAUTHORITY.DA_CODE=INDENTMAST.da_code and INDENTMAST.da_code is not null)DAC_DESC,  "
            sSqlStr = sSqlStr & "  (SELECT initcap(MTC_DESC) "
            sSqlStr = sSqlStr & "  FROM medtype "
            sSqlStr = sSqlStr & "  WHERE medtype.mt_code=INDENTMAST.INC_MTCODE "
            sSqlStr = sSqlStr & "  )meditype, "
            sSqlStr = sSqlStr & "  (SELECT initcap(OUTLET.OUC_DESC) "
            sSqlStr = sSqlStr & "  FROM OUTLET "
            sSqlStr = sSqlStr & "  WHERE OUTLET.OU_CODE = INDENTMAST.OU_CODE "
            sSqlStr = sSqlStr & "  ) OUC_DESC, "
            sSqlStr = sSqlStr & "  NVL(INC_REREQUEST,'N')INC_REREQUEST,  NVL(INC_MARK,'N')INC_MARK, "
            sSqlStr = sSqlStr & "  IND_SALETO, "
            sSqlStr = sSqlStr & "  IND_SALEFROM, "
            sSqlStr = sSqlStr & "  INN_ORDERFORDAY "
            sSqlStr = sSqlStr & "FROM Indentmast "
            sSqlStr = sSqlStr & "WHERE NVL (INDENTMAST.INC_CANCEL, 'N') = 'N' and NVL (INDENTMAST.INC_MARK, 'N') = 'Y' "
            If medtype <> "" Then
                sSqlStr = sSqlStr & "   and INDENTMAST.INC_MTCODE='" & SqlText(medtype.Trim) & "'"
            End If
            sSqlStr = sSqlStr & "    AND  ( INDENTMAST.IND_DATE >= to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss' ) ) and    "
            sSqlStr = sSqlStr & "      ( INDENTMAST.IND_DATE <= to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss' ) )    "
            sSqlStr = sSqlStr & "  AND INDENTMAST.ST_CODE                 = '" & SqlText(ST_CODE.Trim) & "' "
            sSqlStr = sSqlStr & "   ORDER BY  "
            sSqlStr = sSqlStr & "  INDENTMAST.INC_SLNO DESC  "
            _cmd.CommandText = sSqlStr
            Using dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(dr)
            End Using
            _oleDbCon.Close()
            Return _dt
        Catch ex As Exception
            tmpSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _oleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns any value into text for a quoted SQL literal by doubling each single quote, so a'b
    ''' becomes a''b and the literal closes where intended. Convert.ToString formats numbers and
    ''' dates with the current culture before the quotes are doubled.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
