' Reads and writes department issues of pharmacy stock in an Oracle database through OLE DB. It
' searches medicines, outlets and batches, saves an issue as one master row plus detail rows,
' lists saved issues and their lines, and cancels them. Every public method opens its own
' connection from AppSettings.GetConnectionString, binds values through AddParam in the same order
' as the ? placeholders, and disposes command and connection in Finally. Saving and cancelling run
' inside one transaction and call OUT_MED_PROCESSDATE for the outlet before committing. Except
' ValidateStock, each method logs failures through AppSettings.SaveTextToFile and returns Nothing
' or False instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Public Class DepartmentIssueDAL
    ''' <summary>
    ''' Returns the next issue number for the outlet as text by calling the database function
    ''' GEN_ISSUE_NO once through DUAL, so the numbering rule lives in that function. On any failure
    ''' it logs and returns Nothing, so callers must check the value before using it.
    ''' SaveDepatmentIssue does not call this; it takes IM_NO from the DTO it is given.
    ''' </summary>
    Public Function GenerateIssueNo(ByVal OuCode As String) As String
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            sel = "SELECT GEN_ISSUE_NO(?) FROM DUAL"
            AddParam(cmd, OuCode)
            cmd.CommandText = sel
            ' ExecuteScalar reads the first column of the single DUAL row; a NULL from the
            ' function becomes an empty string through DBNull.ToString.
            Dim Genval As String = cmd.ExecuteScalar().ToString()
            Con.Close()
            Return Genval
        Catch ex As Exception
            ' The log entry includes the raw URL of HttpContext.Current.Request, so this handler
            ' and the matching ones in the other methods expect to run within a web request.
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Searches active, stocked, non-asset medicines of one pharmacy outlet whose description, code
    ''' or alias contains Searchval, and returns at most 50 rows sorted by description. With schcode
    ''' set, the scheme columns come from an outer join to SCHEMEMEDICINE for that scheme and
    ''' mhcode. Without it, constants fill the same columns, so callers see one result shape either
    ''' way. HideSaleableItem also drops blocked items. Errors give Nothing.
    ''' </summary>
    Public Function GetMedicineListForDI(ByVal PharmCode As String, ByVal Searchval As String, Optional ByVal HideSaleableItem As Boolean = False, Optional ByVal mhcode As String = "", Optional ByVal schcode As String = "") As DataTable
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            sel = "Select * from (SELECT "
            sel += " MEDDESC.ITC_DESC,MEDDESC.IT_CODE,MEDDESC.ITC_ALIAS, "
            sel += " MEDDESC.ITN_LPRATE,MEDDESC.TX_CODE,MEDDESC.ITN_STRIP, "
            sel += " MEDDESC.ITN_PACK,MEDDESC.ITC_SALTAX,MEDDESC.ITN_MRPACK, "
            sel += " MEDDESC.ITN_MRP, MEDDESC.ITN_SGSTPER,MEDDESC.ITN_CGSTPER,TAX.TXC_DESC,TAX.TXN_PURPER, "
            sel += " TAX.TXN_SALPER,nvl(TAX.txn_cessper,0) txn_cessper,MEDCATEGORY.MCC_STOCKABLE,MEDCATEGORY.MCC_BATCHRQD, "
            sel += " MEDDESC.ITC_BREAKABLE,MEDDESC.ITN_BREAKQTY,MEDDESC.MC_CODE "
            ' Both branches end with a comma and yield SC_STATUS, SC_CODE and INS_APPROVALREQ, so
            ' the column list that follows is shared by both.
            If schcode <> "" Then
                sel += ",NVL(SCHEMEMEDICINE.SC_STATUS,'N')SC_STATUS,nvl(SCHEMEMEDICINE.SC_CODE,'')SC_CODE,nvl(SCHEMEMEDICINE.INS_APPROVALREQ,'N')INS_APPROVALREQ, "
            Else
                sel += ",'N' INS_APPROVALREQ, 'N' SC_STATUS,'' SC_CODE, "
            End If


            sel += " MEDCATEGORY.MCC_ALIAS,PHAMEDDETL.itn_qoh,MEDDESC.cm_code,medgencomb.CMC_DOUBLEVERIFICATION,nvl(PHAMEDDETL.ITN_LOSSE,0) loose "
            sel += " FROM MEDDESC,TAX,MEDCATEGORY,PHAMEDDETL,MEDGENCOMB "
            ' The scheme table is joined only when a scheme is given. Its (+) conditions below
            ' keep medicines that have no scheme row, and NVL then reports those with SC_STATUS
            ' 'N' and INS_APPROVALREQ 'N'.
            If schcode <> "" Then
                sel += ",SCHEMEMEDICINE "
            End If
            sel += " WHERE ( TAX.TX_CODE = MEDDESC.TX_CODE ) and ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and ( phameddetl.it_code = meddesc.it_code) "
            sel += " AND MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE"


            If HideSaleableItem = True Then
                sel += "   AND NVL(MEDDESC.ITC_BLOCK,'N')='N'"
            End If
            ' Asset items are excluded on every call, whatever HideSaleableItem is.
            sel += "   AND NVL(MEDDESC.ITC_ASSESTITEM,'N')='N'"
            ' OLE DB binds ? by position, so the scheme values must be added here, before
            ' PharmCode and the search terms, whose placeholders come later in the text.
            If schcode <> "" Then
                sel += "AND PHAMEDDETL.IT_CODE = SCHEMEMEDICINE .IT_CODE (+) AND  (SCHEMEMEDICINE.SC_CODE(+) = ?) AND SCHEMEMEDICINE.SCC_MHCODE(+)=?"
                AddParam(cmd, schcode)
                AddParam(cmd, mhcode)
            End If
            ' The inner query carries its own ORDER BY and closing bracket, so the ROWNUM filter
            ' appended next limits a set that is already sorted. An item passes the stock test
            ' when either its whole quantity or its loose quantity is above zero.
            sel += " and ( ( MEDDESC.ITC_STATUS = 'Y' ) ) and phameddetl.ou_code = ? AND" + "(MEDDESC.ITC_DESC LIKE '%' || ? || '%' OR MEDDESC.IT_CODE LIKE '%' || ? || '%' OR MEDDESC.ITC_ALIAS LIKE '%' || ? || '%') And (PHAMEDDETL.itn_qoh > 0 or PHAMEDDETL.ITN_LOSSE>0) ORDER BY MEDDESC.ITC_DESC ASC)"
            AddParam(cmd, PharmCode)
            ' Searchval is bound three times because each LIKE has its own placeholder.
            AddParam(cmd, Searchval)
            AddParam(cmd, Searchval)
            AddParam(cmd, Searchval)


            ' ROWNUM is applied to the inner result, which is already sorted, so the first 50 rows
            ' by description are kept.
            sel += " where ROWNUM <= 50"
            sel += " ORDER BY ITC_DESC ASC  "
            cmd.CommandText = sel
            Using odr = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active outlets whose code or description contains Searchword, or whose alias matches
    ''' it as a LIKE pattern, ordered by description. Outlets are restricted to the MHCODE hospital
    ''' only when file is "OPCR". Any other value, including the default, searches outlets of all
    ''' hospitals.
    ''' </summary>
    Public Function GetOutletsForDI(Optional ByVal Searchword As String = "", Optional ByVal file As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            If file = "OPCR" Then
                sel = "SELECT "
                sel += " OUTLET.OUC_DESC, OUTLET.OU_CODE , "
                sel += " OUTLET.OUC_ALIAS ,OUTLET.OUC_STATUS ,OUTLET.OUC_STOCK ,outlet.oun_amount  "
                sel += " FROM  OUTLET  "
                ' MHCODE is the first placeholder in this text, so it is bound before the three
                ' search values.
                sel += " WHERE ( OUTLET.OUC_STATUS = 'Y' ) AND (OUTLET.OUC_MHCODE = ? ) AND (OU_CODE LIKE '%' || ? || '%' OR OUC_DESC LIKE '%' || ? || '%' OR OUC_ALIAS LIKE ?)  "
                AddParam(cmd, MHCODE)
                AddParam(cmd, Searchword)
                AddParam(cmd, Searchword)
                AddParam(cmd, Searchword)
                sel += " ORDER BY OUTLET.OUC_DESC ASC  "
            Else
                sel = "SELECT "
                sel += " OUTLET.OUC_DESC, OUTLET.OU_CODE , "
                sel += " OUTLET.OUC_ALIAS ,OUTLET.OUC_STATUS ,OUTLET.OUC_STOCK ,outlet.oun_amount  "
                sel += " FROM  OUTLET  "
                sel += " WHERE ( OUTLET.OUC_STATUS = 'Y' )  AND (OU_CODE LIKE '%' || ? || '%' OR OUC_DESC LIKE '%' || ? || '%' OR OUC_ALIAS LIKE ?)  "
                AddParam(cmd, Searchword)
                AddParam(cmd, Searchword)
                AddParam(cmd, Searchword)
                sel += " ORDER BY OUTLET.OUC_DESC ASC  "
            End If
            cmd.CommandText = sel
            Using odr = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the stocked batches of one medicine in one outlet, earliest expiry first and then by
    ''' batch number. A batch is skipped if it expires sooner than the outlet's sales-expiry grace
    ''' days from now, which come from PHAPARAM and default to 7 when that column is null. With 7
    ''' days, a batch expiring in 5 days is left out. If PHAPARAM has no row for the outlet, the
    ''' subquery yields NULL and no batch passes the date test.
    ''' </summary>
    Public Function GeBatchDetailsForMedicine(ByVal MedCode As String, ByVal OuCode As String) As DataTable
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Dim dt As New DataTable

        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()

            cmd.Connection = Con
            sel = "SELECT "
            sel += "  PHAMEDSTOCK.ITC_BATCHNO, "
            ' Dates are returned as dd/MM/yyyy text, the same mask SaveDepatmentIssue uses with
            ' TO_DATE when it writes batch dates.
            sel += "TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'dd/MM/yyyy')AS ITD_EXPDATE, "
            sel += " PHAMEDSTOCK.ITC_MRPTYPE, "
            sel += " PHAMEDSTOCK.ITN_MRP,PHAMEDSTOCK.ITN_ORIGINALMRP, "
            sel += " PHAMEDSTOCK.ITN_STRIP, "
            sel += " PHAMEDSTOCK.ITN_PACK, "
            sel += " PHAMEDSTOCK.TX_CODE,TAX.TXC_DESC, "
            sel += " NVL(TAX.TXN_SALPER,0.0) AS TXN_SALPER, NVL(TAX.TXN_CESSPER,0) AS TXN_CESSPER,  "
            sel += " PHAMEDSTOCK.ITC_DOCNO,"
            sel += " TO_CHAR(PHAMEDSTOCK.ITD_DOCDT,'dd/MM/yyyy') AS ITD_DOCDT,"
            sel += " PHAMEDSTOCK.ITC_DOCTYPE,  "
            sel += " PHAMEDSTOCK.ITC_SLNO,  "
            sel += " PHAMEDSTOCK.ITN_PRATE,"
            sel += " PHAMEDSTOCK.ITC_PURTYPE,  "
            sel += " PHAMEDSTOCK.SU_CODE,"
            sel += " PHAMEDSTOCK.IT_CODE,  "
            sel += " PHAMEDSTOCK.OU_CODE,"
            sel += " PHAMEDSTOCK.ITN_LOOSE,  "
            sel += " PHAMEDSTOCK.ITN_QTY,"
            ' This is a display quantity, not a total. If loose is 0, ITN_QTY is returned as is,
            ' so 5 and 0 give 5. If ITN_QTY is whole, loose is appended after a point, so 5 and 3
            ' give 5.3, and 5 and 12 give 5.12. Otherwise ITN_QTY is added to 0.<loose>.
            sel += " decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0,nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE))) qty, "
            ' PRIORITY is a constant 0 column, so every row carries the field.
            sel += " 0 PRIORITY,"
            sel += " PHAMEDSTOCK.pdn_barcode  "
            sel += " FROM PHAMEDSTOCK, "
            sel += " TAX  "
            sel += " WHERE ( PHAMEDSTOCK.TX_CODE = TAX.TX_CODE ) and  "
            sel += " phamedstock.it_code = ? and  "
            AddParam(cmd, MedCode)
            ' OuCode fills two placeholders, the grace-day lookup and the outlet filter, so it is
            ' added twice in that order.
            sel += " phamedstock.itd_expdate >= SYSDATE+(select nvl(PHN_SALESEXPIRYGRACEDAY,7) from phaparam where ou_code=? ) and   "
            AddParam(cmd, OuCode)
            sel += " phamedstock.ou_code = ? and  "
            AddParam(cmd, OuCode)
            sel += " ( ( PHAMEDSTOCK.ITN_QTY > 0 ) or phamedstock.itn_loose > 0 )  "
            sel += " ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC,  "
            sel += "  PHAMEDSTOCK.ITC_BATCHNO ASC  "
            cmd.CommandText = sel
            Using odr = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one issue atomically as a master row from DepMastDto and one detail row per item in
    ''' DepIssueDetDto, all sharing a serial from GEN_ISSUE_SLNO. It returns True only after commit.
    ''' A stock shortfall, a detail insert that affects no rows, or an exception rolls back and
    ''' returns False. An empty detail list still saves the master row and runs OUT_MED_PROCESSDATE.
    ''' </summary>
    Public Function SaveDepatmentIssue(ByVal DepMastDto As DepartmentIssueDto, ByVal DepIssueDetDto As List(Of DepartmentIssueDto)) As Boolean
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim tran As OleDbTransaction
        Dim sel As String = ""
        Dim ItmSlno As String = ""
        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            ' Every statement below runs on cmd under this transaction, so master, details and the
            ' processing call commit or roll back together. tran stays Nothing if opening fails,
            ' which the Catch checks before rolling back.
            tran = Con.BeginTransaction
            cmd.Transaction = tran

            ' The serial is built from the current year on the application server clock and the
            ' multi-hospital code. It links the master row to its detail rows through IMC_SLNO.
            sel = " SELECT GEN_ISSUE_SLNO(?,?) FROM DUAL"
            ' cmd is reused for each statement and AddParam only appends, so Parameters is cleared
            ' before binding each new statement.
            cmd.Parameters.Clear()
            AddParam(cmd, Date.Now.Year)
            AddParam(cmd, DepMastDto.MultiHospitalCode)
            cmd.CommandText = sel
            ItmSlno = cmd.ExecuteScalar().ToString().Trim()

            sel = "SELECT OUC_STOCK FROM OUTLET WHERE OU_CODE=?"
            cmd.Parameters.Clear()
            AddParam(cmd, DepMastDto.IMC_OUCODE)
            cmd.CommandText = sel
            ' Reads the stock flag of the outlet IMC_OUCODE, which each detail row stores in
            ' OUC_STOCK in upper case.
            Dim StkFlg = cmd.ExecuteScalar()

            ' This covers a missing outlet row, where ExecuteScalar gives Nothing, and a null
            ' column, where DBNull.ToString is empty. Either way the flag becomes "N".
            If IsNothing(StkFlg) OrElse Len(StkFlg.ToString.Trim) = 0 Then
                StkFlg = "N"
            End If

            With DepMastDto
                sel = "INSERT INTO DEPTISSUEMAST("
                sel += "IMC_OUCODE,IM_NO,IMD_DATE,IMN_AMOUNT,IMC_CANCEL,"
                sel += "US_CODE,IMC_SLNO,OU_CODE,IMC_TYPE,IMC_FINYEAR,IMC_MHCODE ) "
                sel += "VALUES("
                ' IMD_DATE is the database SYSDATE, IMC_CANCEL starts as 'N' and IMC_TYPE is fixed
                ' at 'D' in the text. These take no parameters, so the eight AddParam calls below
                ' line up with the eight placeholders.
                sel += "?,?,SYSDATE,?,'N', "
                sel += "?,?,?,'D',?,?)"
                cmd.Parameters.Clear()
                AddParam(cmd, .IMC_OUCODE)
                AddParam(cmd, .IM_NO)
                AddParam(cmd, .IMN_AMOUNT)
                AddParam(cmd, .UserCode)
                AddParam(cmd, ItmSlno)
                AddParam(cmd, .Ou_COde)
                AddParam(cmd, CStr(.IMC_FINYEAR))
                AddParam(cmd, .MultiHospitalCode)
                cmd.CommandText = sel
                cmd.ExecuteNonQuery()
            End With

            ' Keeps a running total per batch across the lines of this issue, keyed by item,
            ' trimmed batch number, stock serial and outlet.
            Dim IssuedQty As New Dictionary(Of String, Double)
            For Each kk As DepartmentIssueDto In DepIssueDetDto
                With kk
                    ' ValidateStock opens its own connection outside this transaction. It sees
                    ' only committed stock, so quantities of earlier lines for the same batch are
                    ' added to each check. An exception thrown there reaches the Catch below and
                    ' rolls everything back.
                    Dim BatchKey As String = kk.IT_CODE & "|" & Trim(kk.ITC_BATCHNO) & "|" & kk.ITC_SLNO & "|" & kk.Ou_COde
                    Dim PrevQty As Double = 0
                    IssuedQty.TryGetValue(BatchKey, PrevQty)
                    ' Example: with 6 in stock and two lines of the same batch for 4 and 3, the
                    ' first check tests 4 and passes. The second tests 7 and fails, so the whole
                    ' issue is rolled back.
                    IssuedQty(BatchKey) = PrevQty + CDbl(kk.IDN_QTY)
                    ' A failed check rolls back the master row and any earlier detail rows and
                    ' returns False without writing to the log.
                    If ValidateStock(IssuedQty(BatchKey), kk.IT_CODE, kk.ITC_BATCHNO, kk.ITC_SLNO, kk.Ou_COde) Then
                        sel = "INSERT INTO DEPTISSUEDETL ("
                        sel += "ITC_BATCHNO,IDN_QTY,IDN_LOOSE,ITN_PRATE,IDN_AMOUNT,IMC_SLNO,"
                        sel += "ITD_EXPDATE,ITC_PURTYPE,IM_NO,IMD_DATE,OUC_STOCK,OU_CODE,"
                        sel += "ITC_DOCNO,ITD_DOCDT,ITC_DOCTYPE,IT_CODE,ITN_MRP,ITN_ACTMRP,"
                        sel += "ITC_MRPTYPE,ITN_STRIP,ITC_SLNO,MCC_STOCKABLE,MCC_BATCHRQD,IDN_QOH,"
                        sel += "IMC_CANCEL,SU_CODE,ITN_PACK,TX_CODE,TXN_SALPER,IMC_OUCODE,ITN_ORIGINALMRP,IDC_MHCODE) "
                        sel += "VALUES ("
                        cmd.Parameters.Clear()
                        ' Placeholders are appended in groups, each followed by its AddParam
                        ' calls, so each group's order must match the column list above.
                        sel += "?,?,?,?,?,?,"
                        AddParam(cmd, kk.ITC_BATCHNO)
                        AddParam(cmd, kk.IDN_QTY)
                        AddParam(cmd, kk.IDN_LOOSE)
                        AddParam(cmd, kk.ITN_PRATE)
                        AddParam(cmd, kk.IDN_AMOUNT)
                        AddParam(cmd, ItmSlno)
                        sel += "TO_DATE(?,'dd/MM/yyyy'),?,?,SYSDATE,?,?,"
                        ' The expiry and document dates travel as dd/MM/yyyy text parsed by
                        ' TO_DATE with the same mask, so any time of day on the DTO values is
                        ' dropped.
                        AddParam(cmd, kk.ITD_EXPDATE.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                        AddParam(cmd, kk.ITC_PURTYPE)
                        AddParam(cmd, kk.IM_NO)
                        AddParam(cmd, StkFlg.ToString().Trim().ToUpper())
                        AddParam(cmd, kk.Ou_COde)
                        sel += "?,TO_DATE(?,'dd/MM/yyyy'),?,?,?,?,"
                        AddParam(cmd, kk.ITC_DOCNO)
                        AddParam(cmd, kk.ITD_DOCDT.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                        AddParam(cmd, kk.ITC_DOCTYPE)
                        AddParam(cmd, kk.IT_CODE)
                        AddParam(cmd, kk.ITN_MRP)
                        AddParam(cmd, kk.ITN_ACTMRP)
                        sel += "?,?,?,?,?,?,"
                        AddParam(cmd, kk.ITC_MRPTYPE)
                        AddParam(cmd, kk.ITN_STRIP)
                        AddParam(cmd, kk.ITC_SLNO)
                        AddParam(cmd, kk.MCC_STOCKABLE)
                        AddParam(cmd, kk.MCC_BATCHRQD)
                        AddParam(cmd, CStr(kk.IDN_QOH))
                        ' IMC_CANCEL and ITN_ORIGINALMRP are literals here, so six parameters fill
                        ' the eight remaining columns.
                        sel += "'N',?,?,?,?,?,'',?)"
                        AddParam(cmd, kk.SU_CODE)
                        AddParam(cmd, kk.ITN_PACK)
                        AddParam(cmd, kk.TX_CODE)
                        AddParam(cmd, kk.TXN_SLAPER)
                        AddParam(cmd, kk.IMC_OUCODE)
                        AddParam(cmd, DepMastDto.MultiHospitalCode)
                        cmd.CommandText = sel
                        Dim rres As Integer = cmd.ExecuteNonQuery()
                        ' A zero row count is handled like a failed stock check: rollback and
                        ' False.
                        If rres = 0 Then
                            tran.Rollback()
                            Return False
                        End If

                    Else
                        tran.Rollback()
                        Return False
                    End If

                End With
            Next

            ' This call runs after all detail rows are written and before commit, inside the same
            ' transaction, for the outlet DepMastDto.Ou_COde.
            sel = "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?);END;"
            cmd.Parameters.Clear()
            AddParam(cmd, DepMastDto.Ou_COde)
            cmd.CommandText = sel
            cmd.ExecuteNonQuery()

            tran.Commit()
            Con.Close()
            Return True
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the non-cancelled issues of an outlet, newest first, with dates as dd/MM/yyyy text.
    ''' Slno is a running number from ROW_NUMBER over the same ordering. The department name for
    ''' IMC_OUCODE is looked up from OUTLET. Passing ImNo narrows the list to that issue number.
    ''' </summary>
    Public Function GetMasterData(ByVal OuCode As String, Optional ByVal ImNo As String = "") As DataTable
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Dim dt As New DataTable

        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()

            cmd.Connection = Con
            sel = "SELECT "
            sel += " ROW_NUMBER() OVER(ORDER BY IMD_DATE DESC) AS Slno, "
            sel += " IM_NO AS IssueNo,IMC_SLNO AS ReqNo,TO_CHAR(IMD_DATE,'dd/MM/yyyy' ) AS RequestDate,IMC_OUCODE AS DepCode, "
            sel += " (SELECT OUC_DESC FROM OUTLET WHERE OUTLET.OU_CODE=DEPTISSUEMAST.IMC_OUCODE) AS DepName,IMN_AMOUNT AS Amount  "
            sel += "  FROM DEPTISSUEMAST WHERE OU_CODE=? AND IMC_CANCEL='N' "
            AddParam(cmd, OuCode)

            If ImNo <> "" Then
                sel += " AND IM_NO=? "
                AddParam(cmd, ImNo)
            End If
            sel += " ORDER BY IMD_DATE DESC "
            cmd.CommandText = sel

            Using odr = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels an issue without deleting it. The master row and each of its detail rows get
    ''' IMC_CANCEL 'Y' in one transaction, and US_CODE on the master is replaced by
    ''' DepMastDto.UserCode. The method returns True after commit, or False after rollback and
    ''' logging.
    ''' </summary>
    Public Function DeleteDepartmentIssue(ByVal DepMastDto As DepartmentIssueDto) As Boolean
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim tran As OleDbTransaction
        Dim sel As String = ""
        Dim DeleteDetl As String = ""
        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            tran = Con.BeginTransaction
            cmd.Transaction = tran

            Dim ChildDt As New DataTable
            With DepMastDto
                ' Detail keys are read by IM_NO and outlet before any update. Using closes the
                ' reader before the same command runs again on this connection.
                sel = "SELECT ITC_DOCNO,ITC_DOCTYPE,IT_CODE,ITC_SLNO FROM DEPTISSUEDETL WHERE IM_NO=? AND OU_CODE=?"
                cmd.Parameters.Clear()
                AddParam(cmd, .IM_NO)
                AddParam(cmd, .Ou_COde)
                cmd.CommandText = sel
                Using odr As OleDbDataReader = cmd.ExecuteReader
                    ChildDt.Load(odr)
                End Using

                sel = "UPDATE "
                sel += "DEPTISSUEMAST SET "
                sel += "IMC_CANCEL='Y',US_CODE=? "
                ' The master row is found by the serial Imc_Slno, not by IM_NO, so the DTO must
                ' carry both values.
                sel += "WHERE IMC_SLNO=?"
                cmd.Parameters.Clear()
                AddParam(cmd, .UserCode)
                AddParam(cmd, .Imc_Slno)
                cmd.CommandText = sel
                Dim res As Integer = cmd.ExecuteNonQuery()

                ' Each detail row is matched on the serial plus the document number, document
                ' type, item and stock serial read above.
                For Each drows As Data.DataRow In ChildDt.Rows
                    sel = "UPDATE "
                    sel += "DEPTISSUEDETL SET "
                    sel += "IMC_CANCEL='Y'"
                    sel += "WHERE IMC_SLNO=? AND "
                    sel += "ITC_DOCNO=? AND "
                    sel += "ITC_DOCTYPE=? AND "
                    sel += "IT_CODE=? AND "
                    sel += "ITC_SLNO=?"
                    cmd.Parameters.Clear()
                    AddParam(cmd, .Imc_Slno)
                    AddParam(cmd, drows("ITC_DOCNO").ToString)
                    AddParam(cmd, drows("ITC_DOCTYPE").ToString)
                    AddParam(cmd, drows("IT_CODE").ToString)
                    AddParam(cmd, drows("ITC_SLNO").ToString)
                    cmd.CommandText = sel
                    Dim res1 As Integer = cmd.ExecuteNonQuery()
                Next

            End With

            ' IssueDate is sent as invariant day/month/year text with a 24-hour time and parsed
            ' with the same mask, so the server culture does not matter.
            sel = "BEGIN OUT_MED_PROCESSDATE(TO_DATE(?,'dd/MM/yyyy HH24:MI:SS'),?);END;"
            cmd.Parameters.Clear()
            AddParam(cmd, DepMastDto.IssueDate.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            AddParam(cmd, DepMastDto.Ou_COde)
            cmd.CommandText = sel
            cmd.ExecuteNonQuery()

            tran.Commit()
            Con.Close()
            Return True
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when Qty is no more than the whole quantity of one batch row. The row is
    ''' matched on trimmed batch number, stock serial, item and outlet, and only rows with quantity
    ''' above zero count. With no matching row, stock counts as 0, so any positive Qty fails and 0
    ''' passes. It uses its own connection and has no Catch, so errors reach the caller.
    ''' </summary>
    Public Function ValidateStock(ByVal Qty As Double, ByVal MedCode As String, ByVal BatchCode As String, ByVal ITC_SLNO As String, ByVal oucode As String) As Boolean
        Dim ap As New AppSettings
        Dim cmd1 As New OleDb.OleDbCommand
        Dim Con1 As New OleDb.OleDbConnection
        Dim sel1 As String = ""

        Dim OucRes As Object

        Try
            Con1.ConnectionString = ap.GetConnectionString()
            Con1.Open()
            cmd1.Connection = Con1
            sel1 = "SELECT PHAMEDSTOCK.ITN_QTY FROM PHAMEDSTOCK WHERE ITC_BATCHNO=? AND ITC_SLNO=? AND IT_CODE=? and ITN_QTY>0 And ou_code=? "
            AddParam(cmd1, Trim(BatchCode))
            AddParam(cmd1, ITC_SLNO)
            AddParam(cmd1, MedCode)
            AddParam(cmd1, oucode)
            cmd1.CommandText = sel1
            ' ExecuteScalar takes the first column of the first matching row, and loose units are
            ' not part of the comparison.
            OucRes = cmd1.ExecuteScalar()

            If IsNothing(OucRes) Then OucRes = 0
            If Qty <= CDbl(OucRes) Then
                Return True
            Else
                Return False
            End If
        Finally
            cmd1.Dispose()
            Con1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail lines of one issue, identified by issue number, outlet and serial. Each
    ''' line adds the medicine description and break settings from MEDDESC and the batch's current
    ''' quantity and loose count from PHAMEDSTOCK. Several columns appear twice under different
    ''' aliases, such as Qty and BQty, and Removed is a constant 0 column.
    ''' </summary>
    Public Function GetChildTableData(ByVal Imno As String, ByVal OuCode As String, ByVal ReqNo As String) As DataTable
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Dim dt As New DataTable

        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()

            cmd.Connection = Con
            sel = "SELECT IM_NO,"
            sel += "ROW_NUMBER() OVER(ORDER BY IMD_DATE DESC) AS Slno, IT_CODE AS MedCode,(SELECT ITC_DESC FROM MEDDESC WHERE MEDDESC.IT_CODE=DEPTISSUEDETL.IT_CODE) AS MEDDESC,ITC_DOCNO AS BDocNo,ITD_DOCDT AS BDocDt,ITC_DOCTYPE AS BDocType,  "
            sel += " ITN_PRATE AS BPRate,ITC_PURTYPE AS BPurType, ITN_MRP,ITN_ACTMRP AS BMrp,ITC_MRPTYPE AS BMrpType,ITC_MRPTYPE AS BType,ITN_STRIP AS BStrip,ITN_PACK AS BItnPack,ITC_SLNO AS BItcSlno,MCC_STOCKABLE AS BStockable, "
            sel += " MCC_BATCHRQD AS BBatchRod,ITC_BATCHNO AS BatchCode,TO_CHAR(ITD_EXPDATE,'dd/MM/yyyy') AS BExpDate, IDN_QTY AS Qty,IDN_QTY AS BQty, IDN_LOOSE AS Loose,IDN_LOOSE AS BLoose,IDN_QOH AS BQoH,IDN_AMOUNT  AS BAmount,SU_CODE AS BSUCode,TX_CODE AS BTxCode,TXN_SALPER AS BTxSlaper,(SELECT MEDDESC.ITC_BREAKABLE FROM MEDDESC WHERE MEDDESC.IT_CODE=DEPTISSUEDETL.IT_CODE) AS BREAKABLE,(SELECT MEDDESC.ITN_BREAKQTY FROM MEDDESC WHERE MEDDESC.IT_CODE=DEPTISSUEDETL.IT_CODE) AS BREAKABLEQTY ,  "
            sel += " (SELECT PHAMEDSTOCK.ITN_QTY  FROM PHAMEDSTOCK WHERE PHAMEDSTOCK.ITC_SLNO=DEPTISSUEDETL.ITC_SLNO AND PHAMEDSTOCK.IT_CODE=DEPTISSUEDETL.IT_CODE AND PHAMEDSTOCK.ITC_BATCHNO=DEPTISSUEDETL.ITC_BATCHNO AND PHAMEDSToCK.OU_CODE=? AND  IM_NO=? AND IMC_SLNO=?) AS BActQty,0 AS Removed, "
            ' The nine values are added in the order their placeholders appear. Outlet, issue
            ' number and serial are added for each of the two stock subqueries, then issue number,
            ' outlet and serial for the main filter.
            AddParam(cmd, OuCode)
            AddParam(cmd, Imno)
            AddParam(cmd, ReqNo)
            sel += "(SELECT PHAMEDSTOCK.ITN_LOOSE  FROM PHAMEDSTOCK WHERE PHAMEDSTOCK.ITC_SLNO=DEPTISSUEDETL.ITC_SLNO AND PHAMEDSTOCK.IT_CODE=DEPTISSUEDETL.IT_CODE AND PHAMEDSTOCK.ITC_BATCHNO=DEPTISSUEDETL.ITC_BATCHNO AND PHAMEDSToCK.OU_CODE=? AND  IM_NO=? AND IMC_SLNO=?) AS BActLoose"
            AddParam(cmd, OuCode)
            AddParam(cmd, Imno)
            AddParam(cmd, ReqNo)
            sel += "  FROM DEPTISSUEDETL WHERE IM_NO=? AND OU_CODE=? AND IMC_SLNO=? "
            AddParam(cmd, Imno)
            AddParam(cmd, OuCode)
            AddParam(cmd, ReqNo)


            sel += " ORDER BY IMD_DATE DESC "
            cmd.CommandText = sel
            Using odr = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Works like GeBatchDetailsForMedicine, but only for stock rows whose document number is a
    ''' PRODUCTIONMAST entry with PMC_CSSDSTATUS 'Y'. Each row adds the sterilization batch number
    ''' and expiry date, found through the production batch number. Results are ordered by expiry
    ''' and then batch.
    ''' </summary>
    Public Function GeCSSDBatchDetailsForMedicine(ByVal MedCode As String, ByVal OuCode As String) As DataTable
        Dim ap As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Dim sel As String = ""
        Dim dt As New DataTable

        Try
            Con.ConnectionString = ap.GetConnectionString()
            Con.Open()

            cmd.Connection = Con
            sel = "  SELECT PHAMEDSTOCK.ITC_BATCHNO, "
            sel += "(SELECT CSSDSTERILIZATIONMAST.STC_BATCHNO "
            sel += "FROM CSSDSTERILIZATIONMAST, CSSDSTERILIZATIONDETL "
            sel += "WHERE CSSDSTERILIZATIONMAST.STN_SLNO = CSSDSTERILIZATIONDETL.STN_SLNO "
            sel += "AND CSSDSTERILIZATIONDETL.PMC_BATCHNO = PRODUCTIONMAST.PMC_BATCHNO) STC_BATCHNO, "
            sel += "TO_CHAR (PHAMEDSTOCK.ITD_EXPDATE, 'dd/MM/yyyy') AS ITD_EXPDATE, (SELECT CSSDSTERILIZATIONMAST.STD_EXPIRYDATE FROM CSSDSTERILIZATIONMAST, CSSDSTERILIZATIONDETL  WHERE CSSDSTERILIZATIONMAST.STN_SLNO  = CSSDSTERILIZATIONDETL.STN_SLNO   AND CSSDSTERILIZATIONDETL.PMC_BATCHNO = PRODUCTIONMAST.PMC_BATCHNO   ) STD_EXPIRYDATE, "
            sel += "PHAMEDSTOCK.ITC_MRPTYPE, "
            sel += "PHAMEDSTOCK.ITN_MRP, "
            sel += "PHAMEDSTOCK.ITN_STRIP, "
            sel += "PHAMEDSTOCK.ITN_PACK, "

            sel += "PHAMEDSTOCK.TX_CODE, "

            sel += "NVL (TAX.TXN_SALPER, 0.0) AS TXN_SALPER, "
            sel += "PHAMEDSTOCK.ITC_DOCNO, "
            sel += "TO_CHAR (PHAMEDSTOCK.ITD_DOCDT, 'dd/MM/yyyy') AS ITD_DOCDT, "
            sel += "PHAMEDSTOCK.ITC_DOCTYPE, "
            sel += "PHAMEDSTOCK.ITC_SLNO, "
            sel += "PHAMEDSTOCK.ITN_PRATE, "
            sel += "PHAMEDSTOCK.ITC_PURTYPE, "
            sel += "PHAMEDSTOCK.SU_CODE, "
            sel += "PHAMEDSTOCK.IT_CODE, "
            sel += "PHAMEDSTOCK.OU_CODE, "
            sel += "PHAMEDSTOCK.ITN_LOOSE, "
            sel += "PHAMEDSTOCK.ITN_QTY, "
            ' Builds the same display quantity as GeBatchDetailsForMedicine, so 5 whole and 3
            ' loose give 5.3.
            sel += "DECODE ( "
            sel += "NVL (PHAMEDSTOCK.ITN_LOOSE, 0), "
            sel += "0, PHAMEDSTOCK.ITN_QTY, "
            sel += "DECODE ( "
            sel += "NVL (PHAMEDSTOCK.ITN_QTY, 0) "
            sel += "- TRUNC (NVL (PHAMEDSTOCK.ITN_QTY, 0)), "
            sel += "0, NVL (PHAMEDSTOCK.ITN_QTY, 0) || '.' || PHAMEDSTOCK.ITN_LOOSE, "
            sel += "TO_NUMBER ( "
            sel += "NVL (PHAMEDSTOCK.ITN_QTY, 0)) "
            sel += "+ TO_NUMBER (0 || '.' || PHAMEDSTOCK.ITN_LOOSE))) "
            sel += "qty, "
            sel += "0 PRIORITY, "
            sel += "PHAMEDSTOCK.pdn_barcode, "
            sel += "PRODUCTIONMAST.PMC_CSSDSTATUS "

            sel += "FROM PHAMEDSTOCK, TAX, PRODUCTIONMAST  "
            sel += "WHERE     (PHAMEDSTOCK.TX_CODE = TAX.TX_CODE) "
            sel += "and PRODUCTIONMAST.PM_SLNO=PHAMEDSTOCK.ITC_DOCNO "
            sel += "and PRODUCTIONMAST.PMC_CSSDSTATUS='Y' "
            sel += "AND phamedstock.it_code = ? "
            AddParam(cmd, MedCode)
            ' TRUNC(SYSDATE) is midnight today, so a batch expiring today still appears and no
            ' grace days are applied.
            sel += "AND phamedstock.itd_expdate >= TRUNC (SYSDATE) "
            sel += "AND phamedstock.ou_code =  ? "
            AddParam(cmd, OuCode)
            sel += "AND ( (PHAMEDSTOCK.ITN_QTY > 0) OR phamedstock.itn_loose > 0) "
            sel += "ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC, PHAMEDSTOCK.ITC_BATCHNO ASC  "
            cmd.CommandText = sel
            Using odr = cmd.ExecuteReader()
                dt.Load(odr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends a positional parameter. OLE DB ignores the "?" name and binds by order, so callers
    ''' must add values in placeholder order. A value of Nothing is sent as an empty string rather
    ''' than DBNull.
    ''' </summary>
    Private Shared Sub AddParam(ByVal cmd As OleDb.OleDbCommand, ByVal value As Object)
        If value Is Nothing Then value = ""
        cmd.Parameters.AddWithValue("?", value)
    End Sub
End Class
