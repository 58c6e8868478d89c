' Reads and cancels stock adjustment records, and fetches lookup lists of procedure categories,
' reagent-consumption test results and active outlets. Each method opens its own OleDb connection
' from AppSettings and disposes the command and connection in Finally. Every method catches
' errors, logs them through AppSettings.SaveTextToFile with the request's raw URL, and returns
' Nothing, or False for the cancel, so callers must tell a failed call apart from an empty table.
' CancelStockAdj is the only method that writes: under one transaction it reads the adjustment,
' checks the matching stock row, marks the adjustment cancelled and adds an audit row. Session
' values for user and hospital code feed that audit row and the central-hospital filter in the
' reagent query.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Interface
Imports Cylaza.Sysatro.CAS.Core.business
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports System.Linq
Imports System.Web.Mail
Imports System.Data
Imports System.Globalization


Partial Public Class IndentDAL
    ''' <summary>
    ''' Returns every adjustment row stored under one ST_SLNO, newest first, joined to item, store,
    ''' user, outlet and tax descriptions, as a DataTable shaped for display.
    ''' </summary>
    Public Function GetStockAdjHistoryDetail(ByVal _ImcSlno As String) As DataTable
        Dim appset As New AppSettings
        Dim ItemTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim ItemWhereText As String = ""
        Dim ItemSql As String = ""
        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' PARTITION BY 1 puts all rows in a single partition, so SLNO numbers the whole result
            ' 1, 2, 3... in descending STD_DATE order.
            ItemSql = "SELECT  ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY STKADJPH.STD_DATE DESC) SLNO,  "
            ItemSql = ItemSql + "  INITCAP (MEDDESC.ITC_DESC) ITEM, "
            ItemSql = ItemSql + "  MEDDESC.ITC_ALIAS ITEMCODE,NVL(STKADJPH.ITN_QTY,0) ITN_QTY,NVL(STKADJPH.ITN_LOOSE,0) ITN_LOOSE, "
            ItemSql = ItemSql + "  STKADJPH.ITC_BATCHNO BATCH, "
            ItemSql = ItemSql + "  ROUND(STKADJPH.ITN_QOH,2) QOH, "
            ItemSql = ItemSql + "  ROUND(STKADJPH.ITN_LQOH,2) LOOSEQUANTITY, "
            ' The double-quoted aliases keep the dot in the column name, so readers must use names
            ' such as PHY.STOCK exactly. PHY.STOCK2 and LOOSE.QTY2 repeat ITN_QOH and ITN_LQOH
            ' under another name.
            ItemSql = ItemSql + "  ROUND(STKADJPH.STN_PHYSICAL_STOCK,2) ""PHY.STOCK"", "
            ItemSql = ItemSql + "  ROUND(STKADJPH.STN_PHYSICAL_LSTOCK,2) ""LOOSE.QTY"", "
            ItemSql = ItemSql + "  ROUND(STKADJPH.ITN_QOH,2) ""PHY.STOCK2"", "
            ItemSql = ItemSql + "  ROUND(STKADJPH.ITN_LQOH,2) ""LOOSE.QTY2"", "
            ItemSql = ItemSql + "  INITCAP (PSTPARAM.PSC_DESC) STORE,  STKADJPH.ITD_EXPDATE , "
            ItemSql = ItemSql & "  INITCAP (STKADJPH.STC_DESC) REMARKS, TO_CHAR(STKADJPH.STD_DATE,'dd/MM/yyyy') STD_DATE ,    "
            ' These empty-string columns take no data from any table; they only give the result
            ' those column names.
            ItemSql = ItemSql & "  '' ITEMSLNO,'' DBSERIALNO,'' MEDCODE, '' ITEMCANCEL, '' TYPE, '' DOCTYPE, '' DOCNO, "
            ItemSql = ItemSql & "  '' ITCSLNO,'' STORECODE , '' EXPIRYDATE ,'' PURRATE , '' MRP ,'' OrgMrp, '' SUPPLIER ,  '' ITCNEW ,  '' ITNSTRIP , '' ITNPACK , '' PURTYPE , '' MRPTYPE , '' DOCDT , '' TXCODE,  "
            ' ITC_TYPE 'S' shows as Short and 'E' as Excess; any other value gives a null ADTYPE.
            ItemSql = ItemSql & "  DECODE (ITC_TYPE,'S','Short','E','Excess')  ADTYPE,'' ITN_QOH,'' ITN_LQOH,OUC_DESC,OUTLET.OU_CODE,USERS.USC_NAME,STKADJPH.STD_DATE ADJDATE,STC_MHCODE,STKADJPH.US_CODE,TXC_DESC TAX "
            ItemSql = ItemSql & "  FROM PSTPARAM, STKADJPH, MEDDESC,USERS,OUTLET,TAX "
            ' The (+) marks are Oracle outer joins, so a row with no matching store, tax or user
            ' still appears with those columns null. MEDDESC and OUTLET are inner joins, so a row
            ' with no item or outlet match is dropped.
            ItemSql = ItemSql & "  WHERE PSTPARAM.ST_CODE(+) = STKADJPH.STK_STCODE "
            ItemSql = ItemSql & "  AND STKADJPH.IT_CODE = MEDDESC.IT_CODE "
            ItemSql = ItemSql & "  AND STKADJPH.TX_CODE = TAX.TX_CODE(+)"
            ItemSql = ItemSql & "  AND STKADJPH.US_CODE = USERS.US_CODE(+) "
            ItemSql = ItemSql & "  AND STKADJPH.OU_CODE = OUTLET.OU_CODE "
            ItemSql = ItemSql + "  AND STKADJPH.ST_SLNO = ? "

            cmd.CommandText = ItemSql
            ' A null serial number is sent as an empty string, so the query still runs instead of
            ' failing on a null parameter.
            cmd.Parameters.AddWithValue("?", If(_ImcSlno, ""))
            Using drItems As OleDbDataReader = cmd.ExecuteReader
                ItemTable.Load(drItems)
            End Using
            Return ItemTable
        Catch ex As Exception

            ' Building the log text reads HttpContext.Current.Request, so this path expects to run
            ' inside a web request.
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message.ToString() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels a stock adjustment and returns an Object: True on success, False on any exception,
    ''' "CANCEL" when no uncancelled adjustment exists for the serial number, and "NOSTOCK" when the
    ''' matching stock row is missing or, for an excess adjustment, holds too little stock.
    ''' </summary>
    Public Function CancelStockAdj(ByVal st_slno As String, Optional ByVal _DeleteReason As String = "") As Object
        Dim appset As New AppSettings
        Dim SQLCommand As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim SQLTransaction As OleDbTransaction
        Dim ResultCount As Integer = 1
        Dim Sql As String = ""
        Dim PoNo As String = ""
        Dim GrnNo As String = ""
        Dim GRNOfficeName As String = ""
        Dim STKADJPH As New DataTable
        Dim PHAMEDSTOCK As New DataTable
        Try
            Con.ConnectionString = appset.GetConnectionString()
            Con.Open()
            SQLCommand.Connection = Con
            Dim IT_CODE As String
            Dim ITC_DOCNO As String
            Dim ITC_DOCTYPE As String
            Dim OU_CODE As String
            Dim QTY_NUM As Integer
            Dim FOC_NUM As Integer
            Dim ADJTYPE As String
            ' Every read and write below shares this transaction, so the cancel flag and the audit
            ' row are committed together or not at all.
            SQLTransaction = Con.BeginTransaction
            SQLCommand.Transaction = SQLTransaction
            Sql = " SELECT STKADJPH.ITC_DOCNO,STKADJPH.ITC_DOCTYPE,STKADJPH.OU_CODE,STKADJPH.IT_CODE,STKADJPH.ITN_QTY,ITC_TYPE,STN_PHYSICAL_STOCK,STN_PHYSICAL_LSTOCK, "
            Sql = Sql & " STKADJPH.ITN_LOOSE,STKADJPH.ITC_NEW,UPPER(MEDDESC.ITC_DESC) ITC_DESC,UPPER(OUTLET.OUC_DESC) OUC_DESC,ITC_TYPE  "
            ' Only rows not yet cancelled are read, so a second cancel of the same serial number
            ' finds nothing and returns "CANCEL".
            Sql = Sql & " FROM STKADJPH,MEDDESC,OUTLET WHERE  ST_SLNO=? AND NVL(STC_CANCEL,'N')='N'  "
            Sql = Sql & " AND STKADJPH.OU_CODE=OUTLET.OU_CODE AND STKADJPH.IT_CODE=MEDDESC.IT_CODE  "
            SQLCommand.CommandText = Sql
            SQLCommand.Parameters.Clear()
            SQLCommand.Parameters.AddWithValue("?", If(st_slno, ""))
            Using drSTKADJPH As OleDbDataReader = SQLCommand.ExecuteReader
                STKADJPH.Load(drSTKADJPH)
            End Using
            If IsNothing(STKADJPH) = False Then
                ' The checks and the key values below use only the first adjustment row, even when
                ' several share the serial number.
                If STKADJPH.Rows.Count > 0 Then
                    Dim OUC_DESC As String
                    Dim ITC_DESC As String
                    OUC_DESC = STKADJPH(0)("OUC_DESC")
                    ITC_DESC = STKADJPH(0)("ITC_DESC")
                    ITC_DOCNO = STKADJPH(0)("ITC_DOCNO")
                    ITC_DOCTYPE = STKADJPH(0)("ITC_DOCTYPE")
                    OU_CODE = STKADJPH(0)("OU_CODE")
                    IT_CODE = STKADJPH(0)("IT_CODE")
                    ' A null quantity counts as 0. Val yields a Double, and storing it in an
                    ' Integer rounds any fraction; for example 2.5 becomes 2 by banker's rounding.
                    QTY_NUM = Val(IIf(IsDBNull(STKADJPH(0)("ITN_QTY")), 0, STKADJPH(0)("ITN_QTY")))
                    FOC_NUM = Val(IIf(IsDBNull(STKADJPH(0)("ITN_LOOSE")), 0, STKADJPH(0)("ITN_LOOSE")))
                    ADJTYPE = STKADJPH(0)("ITC_TYPE")
                    Sql = ""
                    Sql = Sql & "SELECT PHAMEDSTOCK.OU_CODE , "
                    Sql = Sql & "  PHAMEDSTOCK.SU_CODE , "
                    Sql = Sql & "  PHAMEDSTOCK.IT_CODE , "
                    Sql = Sql & "  PHAMEDSTOCK.ITC_DOCNO , "
                    Sql = Sql & "  PHAMEDSTOCK.ITD_DOCDT , "
                    Sql = Sql & "  PHAMEDSTOCK.ITC_DOCTYPE , "
                    Sql = Sql & "  PHAMEDSTOCK.ITC_SLNO , "
                    Sql = Sql & "  PHAMEDSTOCK.ITC_BATCHNO , "
                    Sql = Sql & "  PHAMEDSTOCK.ITD_EXPDATE , "
                    Sql = Sql & "  NVL(PHAMEDSTOCK.ITN_QTY,0) ITN_QTY, "
                    Sql = Sql & "  NVL(PHAMEDSTOCK.ITN_LOOSE,0) ITN_LOOSE, "
                    Sql = Sql & "  PHAMEDSTOCK.ITC_PURTYPE , "
                    Sql = Sql & "  PHAMEDSTOCK.ITN_PRATE , "
                    Sql = Sql & "  PHAMEDSTOCK.ITC_MRPTYPE , "
                    Sql = Sql & "  PHAMEDSTOCK.ITN_MRP , "
                    ' A null or zero strip or pack size is returned as 1: NULL gives 1, 0 gives 1,
                    ' 10 stays 10.
                    Sql = Sql & "  DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,1),0,1,NVL(PHAMEDSTOCK.ITN_STRIP,1)) ITN_STRIP , "
                    Sql = Sql & "  DECODE(NVL(PHAMEDSTOCK.ITN_PACK,1),0,1,NVL(PHAMEDSTOCK.ITN_PACK,1)) ITN_PACK , "
                    Sql = Sql & "  PHAMEDSTOCK.TX_CODE "
                    Sql = Sql & "FROM PHAMEDSTOCK "
                    Sql = Sql & "WHERE  PHAMEDSTOCK.OU_CODE=?  "
                    Sql = Sql & "AND PHAMEDSTOCK.IT_CODE=?  "
                    Sql = Sql & "AND PHAMEDSTOCK.ITC_DOCNO=?   "
                    Sql = Sql & "AND PHAMEDSTOCK.ITC_DOCTYPE =? "
                    PHAMEDSTOCK.Clear()
                    SQLCommand.CommandText = Sql
                    SQLCommand.Parameters.Clear()
                    ' OleDb binds ? placeholders by position, so these four values must stay in
                    ' the same order as the WHERE clause: outlet, item, document number, document
                    ' type.
                    SQLCommand.Parameters.AddWithValue("?", OU_CODE)
                    SQLCommand.Parameters.AddWithValue("?", IT_CODE)
                    SQLCommand.Parameters.AddWithValue("?", ITC_DOCNO)
                    SQLCommand.Parameters.AddWithValue("?", ITC_DOCTYPE)
                    Using drPHAMEDSTOCK As OleDbDataReader = SQLCommand.ExecuteReader
                        PHAMEDSTOCK.Load(drPHAMEDSTOCK)
                    End Using
                    ' No stock row for the adjustment's document blocks the cancel. The return
                    ' comes before any write, so the flag and the log are left unchanged.
                    If IsNothing(PHAMEDSTOCK) = True Or PHAMEDSTOCK.Rows.Count = 0 Then
                        Return "NOSTOCK"
                    End If
                    ' For an excess adjustment the first stock row must still hold at least the
                    ' adjusted quantity and loose count. For example, adjusted quantity 5 against
                    ' an on-hand 3 returns "NOSTOCK"; quantity 3 against 5 goes on to the loose
                    ' check.
                    If ADJTYPE = "E" Then
                        Dim ONHANDQTY_NUM As Integer = Val(IIf(IsDBNull(PHAMEDSTOCK(0)("ITN_QTY")), 0, PHAMEDSTOCK(0)("ITN_QTY")))
                        Dim ONHAND_FOC As Integer = Val(IIf(IsDBNull(PHAMEDSTOCK(0)("ITN_LOOSE")), 0, PHAMEDSTOCK(0)("ITN_LOOSE")))
                        If QTY_NUM > ONHANDQTY_NUM Then
                            Return "NOSTOCK"
                        End If
                        If FOC_NUM > ONHAND_FOC Then
                            Return "NOSTOCK"
                        End If
                    End If
                    ' Flags every row with this serial number as cancelled. Zero rows changed
                    ' throws, which leads to the rollback and a False result.
                    Sql = "  UPDATE STKADJPH SET STC_CANCEL='Y' WHERE ST_SLNO=? "
                    SQLCommand.CommandText = Sql
                    SQLCommand.Parameters.Clear()
                    SQLCommand.Parameters.AddWithValue("?", If(st_slno, ""))
                    Dim i As Integer
                    i = SQLCommand.ExecuteNonQuery()
                    If i <= 0 Then
                        Throw New Exception("STKADJPH not updated ")
                    End If
                    ' Adds an audit row stamped with SYSDATE in the same transaction, so a failed
                    ' insert also undoes the cancel flag.
                    Sql = " INSERT INTO APPLOG (APC_MODULE, "
                    Sql = Sql & "                    APD_DATE, "
                    Sql = Sql & "                    APC_DOCNO, "
                    Sql = Sql & "                    APC_TYPE, "
                    Sql = Sql & "                    APC_BEFORE, "
                    Sql = Sql & "                    APC_ACTION, "
                    Sql = Sql & "                    APC_AFTER, "
                    Sql = Sql & "                    PT_NO, "
                    Sql = Sql & "                    US_CODE, "
                    Sql = Sql & "                    APC_REASON, "
                    Sql = Sql & "                    apc_mhcode, "
                    Sql = Sql & "                    apc_machine, "
                    Sql = Sql & "                    apc_osuser, "
                    Sql = Sql & "                    apc_modulefrom) "
                    Sql = Sql & "     VALUES ('IT', "
                    Sql = Sql & "             SYSDATE, "
                    Sql = Sql & "             '', "
                    Sql = Sql & "             'STOCK ADJUSTMENT CANCEL', "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             'M', "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             '', "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             ?, "
                    Sql = Sql & "             'Internal Indent')  "
                    SQLCommand.CommandText = Sql
                    SQLCommand.Parameters.Clear()
                    ' The before and after texts hold the same item, outlet and serial number and
                    ' differ only by a leading space.
                    SQLCommand.Parameters.AddWithValue("?", "(" & ITC_DESC & " )( " & OUC_DESC & ") : " & st_slno)
                    SQLCommand.Parameters.AddWithValue("?", " ( " & ITC_DESC & " )( " & OUC_DESC & ") : " & st_slno)
                    ' Convert.ToString turns a missing session value into an empty string, so
                    ' absent session keys store blanks rather than failing.
                    SQLCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    SQLCommand.Parameters.AddWithValue("?", If(_DeleteReason, ""))
                    SQLCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    SQLCommand.Parameters.AddWithValue("?", "" & appset.GetClientIPAddress())
                    SQLCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserName")))
                    SQLCommand.ExecuteNonQuery()
                Else
                    Return "CANCEL"
                End If
            Else
                Return "CANCEL"
            End If
            ' Commit is reached only after both the update and the audit insert succeed.
            SQLTransaction.Commit()
            Return True
        Catch ex As Exception

            ' Any exception after BeginTransaction is undone by Rollback before False is returned.
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message.ToString() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If SQLTransaction IsNot Nothing Then
                If SQLTransaction IsNot Nothing Then SQLTransaction.Rollback()
            End If
            Return False
        Finally
            SQLCommand.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active procedure categories of type L or R, optionally filtered by a search word
    ''' across code, alias and description, and by an exact code. Any non-empty Type caps the list
    ''' at 50 rows.
    ''' </summary>
    Public Function GetProcedureCategory(Optional ByVal sWord As String = "", Optional ByVal Code As String = "", Optional ByVal Type As String = "") As DataTable
        Dim appset As New AppSettings
        Dim ProCatLSTTable As New DataTable
        Dim SQLCommand As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim ProCatLSTSql As String = ""
        Try
            Con.ConnectionString = appset.GetConnectionString()
            Con.Open()
            SQLCommand.Connection = Con

            ProCatLSTSql = " SELECT PROCATEGORY.PCC_DESC,PROCATEGORY.PCC_ALIAS,PROCATEGORY.PC_CODE "
            ProCatLSTSql += "FROM PROCATEGORY "
            ProCatLSTSql += "WHERE "
            ProCatLSTSql += "NVL(PROCATEGORY.PCC_STATUS,'N')='Y' "
            ProCatLSTSql += "AND PCC_TYPE IN ('L','R') "
            ' Passing Nothing for sWord, Code or Type makes Trim throw; the catch then logs the
            ' error and returns Nothing.
            If sWord.Trim.Length > 0 Then
                ' The columns and sWord are both upper-cased, so the match ignores case.
                ProCatLSTSql += " AND (UPPER(PROCATEGORY.PC_CODE) LIKE '%' || ? || '%' OR UPPER(PROCATEGORY.PCC_ALIAS) LIKE '%' || ? || '%' OR UPPER(PROCATEGORY.PCC_DESC) LIKE '%' || ? || '%') "
                SQLCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                SQLCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                SQLCommand.Parameters.AddWithValue("?", sWord.ToUpper())
            End If
            ' This parameter is added after the three search-word values, matching the order of
            ' the ? placeholders in the finished SQL.
            If Code.Trim.Length > 0 Then
                ProCatLSTSql = ProCatLSTSql & " AND PROCATEGORY.PC_CODE=? "
                SQLCommand.Parameters.AddWithValue("?", Code)
            End If
            ProCatLSTSql += "ORDER BY  PCC_DESC "
            ' ROWNUM is applied to the already ordered inner query, so the cap keeps the first 50
            ' categories by description, not an arbitrary 50.
            If Type.Trim.Length > 0 Then ProCatLSTSql = "SELECT * FROM (" & ProCatLSTSql & ") WHERE ROWNUM <= 50"
            SQLCommand.CommandText = ProCatLSTSql
            Using wreader As OleDbDataReader = SQLCommand.ExecuteReader

                ProCatLSTTable.Load(wreader)
            End Using


            Return ProCatLSTTable
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message.ToString() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SQLCommand.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists billed lab or radiology test results whose sub-procedure appears in
    ''' REAGENTCONSUMPTIONSETTINGS and whose entry date lies in the DTO's date range, with patient
    ''' name, bill and procedure details, newest bill number first.
    ''' </summary>
    Public Function GetReAgentConspList(ByVal _ReAgConspDto As ReagentConsumptionDto) As DataTable

        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim Sql As String = ""
        Dim Table As New DataTable
        Dim whrTxt As String = ""

        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Sql = " SELECT TESTRESULT.BMC_SLNO,TESTRESULT.BMC_CNT,BILLMAST.BM_NO,BILLMAST.BMD_DATE, "
            ' The salutation alias loses its dots and gets ". " added, and the registered patient
            ' name is used when present, otherwise the name on the bill.
            Sql = Sql + "BILLMAST.PT_NO,INITCAP(REPLACE(SALUTATION.SAC_ALIAS,'.','')|| '. ' ||NVL(PATIENT.PTC_PTNAME,BILLMAST.PTC_NAME)) PTC_PTNAME, "
            Sql = Sql + "PROCATEGORY.PC_CODE ,PROCATEGORY.PCC_DESC, "
            Sql = Sql + "M.PD_CODE,M.PDC_DESC,BILLDETL.PDN_RATE,BILLDETL.PDN_QTY,TSC_PDCODESUB, "
            Sql = Sql + "G.PDC_DESC SUB_PDC_DESC ,TSD_ENTDATE "
            Sql = Sql + "FROM TESTRESULT,BILLMAST,BILLDETL,PRODESCRIPTION M,PATIENT,PROCATEGORY,PROGROUP, "
            Sql = Sql + "PRODESCRIPTION G,SALUTATION "
            Sql = Sql + "WHERE TESTRESULT.BMC_SLNO=BILLMAST.BMC_SLNO "
            Sql = Sql + "AND BILLMAST.BMC_SLNO=BILLDETL.BMC_SLNO "
            Sql = Sql + "AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
            Sql = Sql + "AND BILLDETL.PD_CODE=M.PD_CODE "
            Sql = Sql + "AND TESTRESULT.TSC_PDCODESUB=G.PD_CODE "
            Sql = Sql + "AND BILLMAST.PT_NO=PATIENT.PT_NO(+) "
            Sql = Sql + "AND SALUTATION.SA_CODE=BILLMAST.SA_CODE "
            ' Only central-hospital setups restrict bills to the session's HoCode; other setups
            ' return bills for every MH_CODE.
            If GetHospitalSettings().CentralHospital Then
                Sql = Sql + "AND BILLMAST.MH_CODE='" & HttpContext.Current.Session("HoCode") & "' "
            End If
            Sql = Sql + "AND PROCATEGORY.PCC_TYPE IN ('L','R') "
            Sql = Sql + "AND PROGROUP.PC_CODE=PROCATEGORY.PC_CODE "
            Sql = Sql + "AND PROGROUP.PG_CODE=M.PG_CODE "
            ' M is the billed procedure and G the sub-procedure on the result; only sub-procedures
            ' listed in the reagent settings are kept.
            Sql = Sql + "AND TESTRESULT.TSC_PDCODESUB IN (SELECT DISTINCT PD_CODE FROM REAGENTCONSUMPTIONSETTINGS) "
            ' Both bounds are whole days: the from date starts at 00:00:00 and the to date ends at
            ' 23:59:59, so equal from and to dates cover that one full day. InvariantCulture keeps
            ' the '/' separator so the text matches the TO_DATE mask whatever the thread culture
            ' is.
            Sql = Sql + "AND TSD_ENTDATE >= TO_DATE ('" & _ReAgConspDto.ReAgConspFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql + "AND TSD_ENTDATE <= TO_DATE ('" & _ReAgConspDto.ReAgConspToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql + "ORDER BY BM_NO DESC "

            cmd.CommandText = Sql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Table.Load(reader)
            End Using
            Return Table
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message.ToString() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active outlets (OUC_STATUS 'Y') ordered by description, limited to one outlet code
    ''' when one is given.
    ''' </summary>
    Public Function GetOutletsList(Optional ByVal outletCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim outletTable As New DataTable
        Dim SQLCommand As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim outletSql As String = ""
        Try
            Con.ConnectionString = appset.GetConnectionString()
            Con.Open()
            SQLCommand.Connection = Con

            outletSql = " SELECT OU_CODE,OUC_DESC,OUC_ALIAS FROM OUTLET "
            outletSql = outletSql + " WHERE OUC_STATUS='Y'  "
            ' A blank code adds no filter; an inactive or unknown code returns an empty table, not
            ' Nothing.
            If outletCode.Trim.Length > 0 Then
                outletSql = outletSql + " AND OU_CODE=? "
                SQLCommand.Parameters.AddWithValue("?", outletCode)
            End If
            outletSql = outletSql + "order by  OUC_DESC "

            SQLCommand.CommandText = outletSql
            Using drOutlet As OleDbDataReader = SQLCommand.ExecuteReader
                outletTable.Load(drOutlet)
            End Using
            Return outletTable
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message.ToString() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SQLCommand.Dispose()
            Con.Dispose()
        End Try
    End Function
End Class
