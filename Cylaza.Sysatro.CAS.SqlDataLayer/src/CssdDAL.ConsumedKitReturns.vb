' Reads and writes CSSD kit-return data through OleDb against an Oracle-style database (sysdate,
' dual, nvl, initcap and (+) outer joins). Each method opens its own connection from
' AppSettings.GetConnectionString, disposes the command and connection in Finally, and on any
' exception logs through SaveTextToFile and returns False or Nothing instead of rethrowing.
' GetConsumedKitsforMarking lists consumed CSSD items for an outlet whose consumption master still
' has DTC_CSSDKITRETURN = 'N'. SaveReturnMarkedItems takes marked items, builds issue master and
' detail rows from pharmacy stock, and then sets that return flag, so marked items drop out of the
' list. Hospital, outlet and user context come from the ASP.NET session keys HoCode,
' IndentOutletCode and UserCode.
#Region "Imports"

Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer.IndentDAL

#End Region


Partial Public Class CssdDAL

    ''' <summary>
    ''' Sets CSC_ITEMADDED to 'C' on the CSSDBOOKING rows with the given serial number, inside a
    ''' transaction. It returns True after commit even when no row matches, because the affected-row
    ''' count is not checked. It returns False after logging and rolling back.
    ''' </summary>
    Public Function UpdateCSSDBookingAfterEndProcess(ByVal CSNSLNO As String) As Boolean

        Dim scmd As New System.Data.OleDb.OleDbCommand
        Dim sTx As System.Data.OleDb.OleDbTransaction
        Dim sqlConn As New System.Data.OleDb.OleDbConnection
        Dim cAppSettings As New AppSettings
        Dim AppSettingsdal As New SettingsDAL


        Try

            sqlConn.ConnectionString = cAppSettings.GetConnectionString()
            sqlConn.Open()
            scmd.Connection = sqlConn
            ' The transaction is begun before the command is bound to it. OleDb rejects a command
            ' that runs on a connection with a pending local transaction unless the command's
            ' Transaction property is set to that transaction.
            sTx = sqlConn.BeginTransaction
            scmd.Transaction = sTx

            Dim sSQLString As String = ""

            sSQLString = "UPDATE CSSDBOOKING SET CSC_ITEMADDED ='C' WHERE CSN_SLNO   =?"
            ' OleDb binds "?" placeholders by position, and the name passed here is ignored.
            ' Appending "" turns a Nothing argument into an empty string parameter.
            scmd.Parameters.AddWithValue("?", CSNSLNO & "")

            scmd.CommandText = sSQLString
            scmd.ExecuteNonQuery()
            sTx.Commit()
            Return True

        Catch ex As Exception

            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside an HTTP request.
            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback is attempted only when BeginTransaction has already produced a transaction.
            If sTx IsNot Nothing Then sTx.Rollback()
            Return False

        Finally
            scmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns MHC_CSSDSTERIENDMETHOD for the hospital whose code is in Session("HoCode"). The
    ''' result is Nothing when no row matches or when the query fails, so callers must handle
    ''' Nothing.
    ''' </summary>
    Public Function GetParamForHFHChange() As String

        Dim cAppSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sCommand As New OleDbCommand
        Dim nHFHChannge As String = ""

        Dim sSQLString As String = ""

        Try

            ' Refreshes the class-level sClinicalUser as a side effect of the call. The query
            ' below does not depend on it.
            sClinicalUser = cAppSettings.GetClinicalUser()

            sqlConn.ConnectionString = cAppSettings.GetConnectionString()
            sqlConn.Open()

            sCommand.Connection = sqlConn

            sSQLString = "SELECT MHC_CSSDSTERIENDMETHOD from MULTIHOSPITAL "
            sSQLString = sSQLString & " where MH_CODE            =?"
            sCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")

            sCommand.CommandText = sSQLString

            ' ExecuteScalar returns the first column of the first row. Assigning it to a String
            ' converts the value implicitly.
            nHFHChannge = sCommand.ExecuteScalar
            sqlConn.Close()

            Return nHFHChannge

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            sCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists consumed CSSD items (MEDDESC.ITC_CSSDITEM = 'Y') for one outlet whose consumption
    ''' master is not yet marked as kit-returned. Each row carries patient, item, batch, quantity
    ''' and amount, and the rows are sorted newest first by DED_DATE. The result is an empty table
    ''' when nothing matches and Nothing on error.
    ''' </summary>
    Public Function GetConsumedKitsforMarking(ByVal oucode As String) As DataTable

        Dim cAppSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sCommand As New OleDbCommand
        Dim dTable As New DataTable

        Dim sSQLString As String = ""
        Dim sSQLString1 As String = ""
        Dim sSQLString2 As String = ""

        Try

            sClinicalUser = cAppSettings.GetClinicalUser()

            sqlConn.ConnectionString = cAppSettings.GetConnectionString()
            sqlConn.Open()

            sCommand.Connection = sqlConn

            sSQLString = "SELECT DEPTCONSUMPTIONDETL.IT_CODE, "
            sSQLString = sSQLString & "  initcap(MEDDESC.ITC_DESC) ITC_DESC, "
            sSQLString = sSQLString & "  initcap(DEPTCONSUMPTIONDETL.ITC_BATCHNO) ITC_BATCHNO, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONDETL.DCN_QTY, "
            sSQLString = sSQLString & "  initcap(PATIENT.PTC_PTNAME) PTC_PTNAME, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.PT_NO, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.DEC_NO, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.DEC_SLNO,DEPTISSUEDETL.OU_CODE,DEPTCONSUMPTIONDETL.DED_DATE,DEPTCONSUMPTIONMAST.DEN_AMOUNT "
            sSQLString = sSQLString & "FROM DEPTCONSUMPTIONDETL, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST, "
            sSQLString = sSQLString & "  PATIENT, "
            sSQLString = sSQLString & "  DEPTISSUEDETL, "
            sSQLString = sSQLString & "  MEDDESC "
            sSQLString = sSQLString & "WHERE DEPTCONSUMPTIONMAST.DEC_SLNO= DEPTCONSUMPTIONDETL.DEC_SLNO "
            sSQLString = sSQLString & "AND DEPTCONSUMPTIONMAST.DEC_NO    = DEPTCONSUMPTIONDETL.DEC_NO "
            sSQLString = sSQLString & "AND DEPTCONSUMPTIONMAST.PT_NO     = PATIENT.PT_NO "
            ' The (+) marks DEPTISSUEDETL as the optional side of the join on batch, document
            ' number, document type, serial, item and outlet. A consumption line with no matching
            ' issue line still appears, with a null DEPTISSUEDETL.OU_CODE.
            sSQLString = sSQLString & "AND DEPTISSUEDETL.ITC_BATCHNO(+)     =DEPTCONSUMPTIONDETL.ITC_BATCHNO "
            sSQLString = sSQLString & "AND DEPTISSUEDETL.ITC_DOCNO(+)       =DEPTCONSUMPTIONDETL.ITC_DOCNO "
            sSQLString = sSQLString & "AND DEPTISSUEDETL.ITC_DOCTYPE(+)     =DEPTCONSUMPTIONDETL.ITC_DOCTYPE "
            sSQLString = sSQLString & "AND DEPTISSUEDETL.ITC_SLNO(+)        =DEPTCONSUMPTIONDETL.ITC_SLNO "
            sSQLString = sSQLString & "AND DEPTISSUEDETL.IT_CODE(+)         =DEPTCONSUMPTIONDETL.IT_CODE "
            sSQLString = sSQLString & "AND DEPTISSUEDETL.IMC_OUCODE(+)      =DEPTCONSUMPTIONDETL.OU_CODE "
            sSQLString = sSQLString & "AND MEDDESC.IT_CODE               =DEPTCONSUMPTIONDETL.IT_CODE "
            sSQLString = sSQLString & "AND MEDDESC.ITC_CSSDITEM          ='Y' "
            sSQLString = sSQLString & "AND DEPTCONSUMPTIONDETL.OU_CODE=? "
            ' This is the query's only placeholder, so parameter order is not a concern here even
            ' though the SQL text continues after it.
            sCommand.Parameters.AddWithValue("?", oucode & "")
            ' Only consumption masters still flagged 'N' are listed. SaveReturnMarkedItems
            ' overwrites this flag, which is what removes returned kits from the list.
            sSQLString = sSQLString & "AND DEPTCONSUMPTIONMAST.DTC_CSSDKITRETURN='N' "

            ' The grouping covers every underlying selected column, so it works like DISTINCT. It
            ' collapses identical rows, for example when several issue lines match the outer join
            ' with the same values.
            sSQLString = sSQLString & "  GROUP BY DEPTCONSUMPTIONDETL.IT_CODE, "
            sSQLString = sSQLString & "  MEDDESC.ITC_DESC, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONDETL.ITC_BATCHNO , "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONDETL.DCN_QTY, "
            sSQLString = sSQLString & "  PATIENT.PTC_PTNAME , "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.PT_NO, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.DEC_NO, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.DEC_SLNO, "
            sSQLString = sSQLString & "  DEPTISSUEDETL.OU_CODE, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONDETL.DED_DATE, "
            sSQLString = sSQLString & "  DEPTCONSUMPTIONMAST.DEN_AMOUNT "
            sSQLString = sSQLString & "ORDER BY DEPTCONSUMPTIONDETL.DED_DATE DESC"

            sCommand.CommandText = sSQLString

            ' Load consumes the whole reader, and Using closes the reader before the connection is
            ' closed below.
            Using ord As OleDbDataReader = sCommand.ExecuteReader()
                dTable.Load(ord)
            End Using
            sqlConn.Close()


            Return dTable

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            sCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Handles each marked item in its own transaction. It reads the reusable-kit detail rows for
    ''' the item's DEC_SLNO. When there are detail rows, it creates one DEPTISSUEMAST record with
    ''' generated numbers and one DEPTISSUEDETL line per stocked detail row, copied from
    ''' PHAMEDSTOCK. It then stamps the consumption master with the return flag, outlet, user and
    ''' date, and commits. A failure rolls back only the item in progress, leaves earlier items
    ''' committed, and returns False.
    ''' </summary>
    Public Function SaveReturnMarkedItems(ByVal kitmarking As CSSDReturnKitMarkingDto) As Boolean

        Dim sTx As OleDb.OleDbTransaction
        Dim scmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConn As New System.Data.OleDb.OleDbConnection
        Dim cAppSettings As New AppSettings
        Dim hospitalsettings As New CSSDHospitalSettingsDto
        Dim indentdal As New IndentDAL
        Dim outletsettings As IndentOutletSettingsDto
        Dim pharmacysettings As PharmacySettingsDto
        Dim AppSettingsdal As New SettingsDAL

        ' nLcount is the line order (imn_order) of detail rows inside one issue. It starts at 1
        ' and is reset for each item after the master insert.
        Dim nLcount As Integer = 1
        Dim sHosIssueSlNo As String = ""
        Dim sDockno As String = ""
        Dim sFinyear As String = ""
        Dim sHosAbbrev As String = ""

        Dim sSQLString As String
        Dim sOutletPharma As String

        ' These variables are reassigned for every item that produces an issue, so values from one
        ' item do not carry meaning into the next.
        sHosIssueSlNo = ""
        sDockno = ""
        sFinyear = ""

        pharmacysettings = New PharmacySettingsDto
        hospitalsettings = New CSSDHospitalSettingsDto
        outletsettings = New IndentOutletSettingsDto
        indentdal = New IndentDAL

        Try

            sqlConn.ConnectionString = cAppSettings.GetConnectionString()
            sqlConn.Open()
            scmd.Connection = sqlConn

            ' Pharmacy, hospital and outlet settings are read once, before the loop, and are
            ' reused for every item and row.
            pharmacysettings = indentdal.GetPharmacySettings(HttpContext.Current.Session("IndentOutletcode"), "")
            hospitalsettings = GetHospitalSettings()
            outletsettings = indentdal.GetOutletSettings(HttpContext.Current.Session("IndentOutletCode"), "")

            With kitmarking
                For Each item In kitmarking.itemlist
                    Dim dtmarkingitems As New DataTable
                    ' Only one transaction may be open on an OleDb connection, so each item's
                    ' transaction is committed before the next iteration begins a new one.
                    sTx = sqlConn.BeginTransaction
                    scmd.Transaction = sTx

                    ' The single command object is reused for every statement. Parameters are
                    ' cleared each time because leftover positional values would bind to the wrong
                    ' placeholders.
                    scmd.Parameters.Clear()
                    sSQLString = "select DEPTREUSABLEITEMDETL.IT_CODE,ITN_ACTMRP,MCC_STOCKABLE,MCC_BATCHRQD,DCN_QTY,DCN_AMOUNT,TXN_SALPER,ITC_DOCTYPE,ITC_DOCNO,ITC_SLNO,ITC_BATCHNO, "
                    sSQLString = sSQLString & "itc_breakable,itn_breakqty from DEPTREUSABLEITEMDETL,MEDDESC where  DEPTREUSABLEITEMDETL.IT_CODE=meddesc.IT_CODE AND DEC_SLNO   =? "
                    scmd.Parameters.AddWithValue("?", item.DEC_SLNO & "")

                    scmd.CommandText = sSQLString
                    Using ord1 As OleDb.OleDbDataReader = scmd.ExecuteReader()
                        dtmarkingitems.Load(ord1)
                    End Using
                    ' With no reusable detail rows, no issue records are created. The consumption
                    ' master is still updated below.
                    If dtmarkingitems.Rows.Count = 0 Then
                    Else
                        scmd.Parameters.Clear()
                        If hospitalsettings.CentralHospital = True Then
                            ' The current year is written into the SQL text as a literal. In a
                            ' central-hospital setup, the database function Gen_issue_SlNo also
                            ' receives HoCode as a bound second argument.
                            sSQLString = "Select Gen_issue_SlNo( '" & Date.Now.Year & "', ?) From Dual"
                            scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                        Else
                            sSQLString = "Select Gen_issue_SlNo( '" & Date.Now.Year & "') From Dual"
                        End If

                        scmd.CommandText = sSQLString
                        sHosIssueSlNo = scmd.ExecuteScalar

                        scmd.Parameters.Clear()
                        sSQLString = "select gen_issue_no(?) from dual"
                        scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("IndentOutletcode") & "")
                        scmd.CommandText = sSQLString
                        ' Appending "" makes a null result an empty string, so the default below
                        ' applies.
                        sDockno = scmd.ExecuteScalar & ""

                        If sDockno = "" Then
                            sDockno = "000001"
                        End If

                        ' The financial year is built from two-digit years and changes after month
                        ' 3. For a year ending in 24, months 1–3 give "2324" and months 4–12 give
                        ' "2425". Right(…, 2) also drops the leading space that Str puts before
                        ' positive numbers.
                        If Date.Now.Month <= 3 Then
                            sFinyear = Right(Str(Date.Now.Year - 1), 2) & Right(Str(Date.Now.Year), 2)
                        Else
                            sFinyear = Right(Str(Date.Now.Year), 2) & Right(Str(Date.Now.Year + 1), 2)
                        End If

                        scmd.Parameters.Clear()
                        ' The column list and the values list must stay the same length. The
                        ' central-hospital case adds two columns here and two bound values at the
                        ' end.
                        sSQLString = " Insert into DEPTISSUEMAST "
                        sSQLString = sSQLString & "   (OU_CODE,  "
                        sSQLString = sSQLString & "    IM_NO, IMC_SLNO, IMD_DATE, IMC_OUCODE, IMN_AMOUNT,  "
                        sSQLString = sSQLString & "    IMC_CANCEL, IMC_TYPE, US_CODE, IMC_FINYEAR,  "
                        sSQLString = sSQLString & "    IMC_RECV,IMC_MARK "

                        If hospitalsettings.CentralHospital = True Then
                            sSQLString = sSQLString & " ,IMC_DESTMHCODE,IMC_MHCODE ) "
                        Else
                            sSQLString = sSQLString & ")"
                        End If

                        sSQLString = sSQLString & " values ( "
                        ' Each parameter is added right after the text that holds its placeholder,
                        ' so positional order matches the SQL. Moving any AddWithValue call shifts
                        ' every later binding. The bound values are outlet, issue number, serial,
                        ' returning outlet, amount, user and financial year.
                        sSQLString = sSQLString & " ? , ? , ?  , "
                        scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("IndentOutletCode") & "")
                        scmd.Parameters.AddWithValue("?", sDockno & "")
                        scmd.Parameters.AddWithValue("?", sHosIssueSlNo & "")
                        sSQLString = sSQLString & " sysdate , ? , ?, 'N', 'O' , ? ,    "
                        scmd.Parameters.AddWithValue("?", item.RetOucode & "")
                        scmd.Parameters.AddWithValue("?", item.DEN_AMOUNT)
                        scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        sSQLString = sSQLString & " ? , '' "
                        scmd.Parameters.AddWithValue("?", sFinyear & "")

                        ' IMC_MARK is 'Y' for a direct issue. With no pharmacy configured
                        ' (PharmacyCount = 0), the outlet's OutletDirectIssue decides; otherwise
                        ' the pharmacy's PharmacyDirectIssue decides. The same rule sets idc_mark
                        ' on each detail line.
                        If pharmacysettings.PharmacyCount = 0 Then
                            If outletsettings.OutletDirectIssue Then
                                sSQLString = sSQLString & ",'Y'"
                            Else
                                sSQLString = sSQLString & ",'N'"
                            End If
                        ElseIf pharmacysettings.PharmacyDirectIssue Then
                            sSQLString = sSQLString & ",'Y'"
                        Else
                            sSQLString = sSQLString & ",'N'"
                        End If

                        If hospitalsettings.CentralHospital = True Then
                            ' HoCode fills both IMC_DESTMHCODE and IMC_MHCODE.
                            sSQLString = sSQLString & ",?,?) "
                            scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                            scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                        Else
                            sSQLString = sSQLString & ")  "
                        End If

                        scmd.CommandText = sSQLString
                        Dim rowaffected As Integer = scmd.ExecuteNonQuery()
                        ' A zero-row insert is treated as a failure. The throw goes to Catch,
                        ' which rolls back this item, and the method returns False.
                        If rowaffected <= 0 Then
                            Throw New Exception("DEPTISSUEMAST not updated ")
                        End If
                        nLcount = 1
                        If dtmarkingitems IsNot Nothing Then
                            If dtmarkingitems.Rows.Count > 0 Then

                                For Each dtmarkingitemsrows As DataRow In dtmarkingitems.Rows

                                    scmd.Parameters.Clear()
                                    ' Reads the stock flag of the returning outlet, which is
                                    ' copied into ouc_stock on the detail line. It depends only on
                                    ' item.RetOucode but is queried again for every row.
                                    sSQLString = "select  ouc_stock from outlet where ou_code = ?"
                                    scmd.Parameters.AddWithValue("?", item.RetOucode & "")
                                    scmd.CommandText = sSQLString
                                    sOutletPharma = scmd.ExecuteScalar

                                    Dim nActstock As Double = 0

                                    scmd.Parameters.Clear()
                                    ' Finds the stock quantity for the exact item, document type,
                                    ' document number and serial in the current outlet. When no
                                    ' row exists, ExecuteScalar yields Nothing, which converts to
                                    ' 0 for the Double, so the row is skipped.
                                    sSQLString = "select nvl(itn_qty,0) Stock  from  phamedstock  where phamedstock.it_code = ?"
                                    scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("IT_CODE").ToString)
                                    sSQLString = sSQLString & " and phamedstock.ITC_DOCTYPE = ?" & "   and phamedstock.ITC_DOCNO = ?"
                                    scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_DOCTYPE").ToString)
                                    scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_DOCNO").ToString)
                                    sSQLString = sSQLString & " and phamedstock.ITC_SLNO = ? "
                                    scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_SLNO").ToString)

                                    ' The batch condition and its placeholder are added only for a
                                    ' non-null, non-blank batch, so the placeholder count varies.
                                    ' The insert below repeats the same test, so both statements
                                    ' match the same stock row.
                                    If IsDBNull(dtmarkingitemsrows.Item("ITC_BATCHNO")) = False Then
                                        If dtmarkingitemsrows.Item("ITC_BATCHNO").ToString.Trim.Length > 0 Then
                                            sSQLString = sSQLString & "  and phamedstock.ITC_BATCHNO = ?"
                                            scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_BATCHNO").ToString)
                                        End If
                                    End If

                                    sSQLString = sSQLString & " and ou_code = ?"
                                    scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("IndentOutletCode") & "")
                                    scmd.CommandText = sSQLString

                                    nActstock = scmd.ExecuteScalar

                                    ' With zero stock, no detail line is written for this row. The
                                    ' issue master already inserted for the item stays, and
                                    ' processing continues.
                                    If nActstock = 0 Then
                                    Else
                                        ' The issued quantity is capped at the consumed quantity.
                                        ' For example, stock 10 with DCN_QTY 4 issues 4, and stock
                                        ' 3 with DCN_QTY 4 issues 3.
                                        If nActstock >= dtmarkingitemsrows.Item("DCN_QTY") Then
                                            nActstock = dtmarkingitemsrows.Item("DCN_QTY")
                                        End If

                                        scmd.Parameters.Clear()
                                        ' INSERT … SELECT takes document, pricing, batch, expiry,
                                        ' supplier and tax columns from the matching PHAMEDSTOCK
                                        ' row. It fills idn_qty with the capped quantity, idn_qoh
                                        ' with the current stock itn_qty, idn_loose and idn_retqty
                                        ' with 0, and imc_cancel with 'N'.
                                        sSQLString = " insert into deptissuedetl "
                                        sSQLString = sSQLString & "   (ou_code,  "
                                        sSQLString = sSQLString & "    ouc_stock, imc_oucode, im_no, imc_slno, imd_date,  "
                                        sSQLString = sSQLString & "    it_code, itc_docno, itd_docdt, itc_doctype, itn_prate,  "
                                        sSQLString = sSQLString & "    itc_purtype, itn_mrp, itn_actmrp, itc_mrptype, itn_strip,  "
                                        sSQLString = sSQLString & "    itn_pack, itc_slno, mcc_stockable, mcc_batchrqd, itc_batchno,  "
                                        sSQLString = sSQLString & "    itd_expdate, idn_qty, idn_loose, idn_qoh, idn_amount,  "
                                        sSQLString = sSQLString & "    imc_cancel, su_code, tx_code, txn_salper, idn_retqty,  "
                                        sSQLString = sSQLString & "    itn_originalmrp, imn_order  ,  "
                                        sSQLString = sSQLString & "    dpc_itc_breakable, dpn_itn_breakqty ,  idc_mark  "

                                        If hospitalsettings.CentralHospital = True Then
                                            sSQLString = sSQLString & " ,idc_mhcode )  "
                                        Else
                                            sSQLString = sSQLString & "  ) "
                                        End If

                                        sSQLString = sSQLString & "select ? , ? ,    ? , ? ,  "
                                        scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("IndentOutletcode") & "")
                                        scmd.Parameters.AddWithValue("?", sOutletPharma & "")
                                        scmd.Parameters.AddWithValue("?", item.RetOucode & "")
                                        scmd.Parameters.AddWithValue("?", sDockno & "")
                                        sSQLString = sSQLString & " ? , sysdate , ? , itc_docno , itd_docdt , itc_doctype , itn_prate , itc_purtype,   "
                                        scmd.Parameters.AddWithValue("?", sHosIssueSlNo & "")
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("IT_CODE").ToString)
                                        ' ITN_ACTMRP, the quantity, DCN_AMOUNT, TXN_SALPER,
                                        ' nLcount and itn_breakqty are written into the SQL as
                                        ' literal text, with DBNull written as null. They add no
                                        ' placeholders, so the positional bindings stay aligned.
                                        sSQLString = sSQLString & "  itn_mrp , " & If(IsDBNull(dtmarkingitemsrows.Item("ITN_ACTMRP")), "null", dtmarkingitemsrows.Item("ITN_ACTMRP")) & " , itc_mrptype, itn_strip , itn_pack , itc_slno ,  ? , ?,"
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("MCC_STOCKABLE").ToString)
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("MCC_BATCHRQD").ToString)
                                        sSQLString = sSQLString & "  itc_batchno , itd_expdate ," & nActstock & " ,0,  itn_qty ,   "
                                        sSQLString = sSQLString & " " & If(IsDBNull(dtmarkingitemsrows.Item("DCN_AMOUNT")), "null", dtmarkingitemsrows.Item("DCN_AMOUNT")) & "  , 'N' , su_code  , tx_code  , " & If(IsDBNull(dtmarkingitemsrows.Item("TXN_SALPER")), "null", dtmarkingitemsrows.Item("TXN_SALPER")) & " , 0 , "
                                        sSQLString = sSQLString & " itn_originalmrp ," & nLcount & ",?  , " & If(IsDBNull(dtmarkingitemsrows.Item("itn_breakqty")), "null", dtmarkingitemsrows.Item("itn_breakqty")) & " "
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("itc_breakable").ToString)

                                        If pharmacysettings.PharmacyCount = 0 Then
                                            If outletsettings.OutletDirectIssue Then
                                                sSQLString = sSQLString & ",'Y'"
                                            Else
                                                sSQLString = sSQLString & ",'N'"
                                            End If
                                        ElseIf pharmacysettings.PharmacyDirectIssue Then
                                            sSQLString = sSQLString & ",'Y'"
                                        Else
                                            sSQLString = sSQLString & ",'N'"
                                        End If

                                        If hospitalsettings.CentralHospital = True Then
                                            ' In a central-hospital setup, HoCode fills the extra
                                            ' idc_mhcode column declared in the column list above.
                                            sSQLString = sSQLString & " ,?  "
                                            scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                                        End If

                                        ' This WHERE clause must stay identical to the stock query
                                        ' above so that exactly the checked stock row is copied.
                                        sSQLString = sSQLString & " from  phamedstock  where phamedstock.it_code = ?"
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("IT_CODE").ToString)

                                        sSQLString = sSQLString & " and phamedstock.ITC_DOCTYPE = ?" & "   and phamedstock.ITC_DOCNO = ?"
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_DOCTYPE").ToString)
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_DOCNO").ToString)
                                        sSQLString = sSQLString & " and phamedstock.ITC_SLNO = ? "
                                        scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_SLNO").ToString)

                                        If IsDBNull(dtmarkingitemsrows.Item("ITC_BATCHNO")) = False Then
                                            If dtmarkingitemsrows.Item("ITC_BATCHNO").ToString.Trim.Length > 0 Then
                                                sSQLString = sSQLString & "  and phamedstock.ITC_BATCHNO = ?"
                                                scmd.Parameters.AddWithValue("?", dtmarkingitemsrows.Item("ITC_BATCHNO").ToString)
                                            End If
                                        End If

                                        sSQLString = sSQLString & " and   ou_code = ?"
                                        scmd.Parameters.AddWithValue("?", HttpContext.Current.Session("IndentOutletCode") & "")
                                        ' The counter advances only when a line is built, so
                                        ' imn_order runs 1, 2, 3 over the inserted lines, and
                                        ' skipped zero-stock rows leave no gaps.
                                        nLcount = nLcount + 1

                                        scmd.CommandText = sSQLString
                                        Dim rowaffected1 As Integer = scmd.ExecuteNonQuery()
                                        If rowaffected1 <= 0 Then
                                            Throw New Exception("DEPTISSUEDETL not updated ")
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    End If

                    'Update the Consumption Mast table
                    scmd.Parameters.Clear()
                    ' Runs for every item, including items with no reusable rows or no stock.
                    ' CStr(item.KitReturn) becomes the new flag, and any value other than 'N'
                    ' hides the kit from GetConsumedKitsforMarking. The affected-row count is not
                    ' checked here.
                    sSQLString = "UPDATE DEPTCONSUMPTIONMAST  "
                    sSQLString = sSQLString & "SET DTC_CSSDKITRETURN =?, "
                    scmd.Parameters.AddWithValue("?", CStr(item.KitReturn) & "")
                    sSQLString = sSQLString & "  DTC_CSSDKITRETOUCODE   =? , "
                    scmd.Parameters.AddWithValue("?", item.RetOucode & "")
                    sSQLString = sSQLString & "  DTC_CSSDKITRETUSCODE = ? , "
                    scmd.Parameters.AddWithValue("?", item.RetUscode & "")
                    sSQLString = sSQLString & "  DTD_CSSDKITRETDATE=sysdate"
                    sSQLString = sSQLString & "  WHERE DEC_SLNO   =? "
                    scmd.Parameters.AddWithValue("?", item.DEC_SLNO & "")
                    scmd.CommandText = sSQLString
                    scmd.ExecuteNonQuery()

                    ' Committing per item makes each item atomic on its own. Items committed
                    ' before a later failure are not undone.
                    sTx.Commit()

                Next
            End With

            ' An empty itemlist writes nothing and still returns True.
            Return True

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Rolls back the transaction of the item being processed when the exception occurred.
            If sTx IsNot Nothing Then sTx.Rollback()
            Return False

        Finally
            scmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


End Class
