' Reads store, outlet and pharmacy configuration and stock figures for the indent module from an
' Oracle-style database through OleDb. Each method opens its own connection from AppSettings,
' builds SQL text with positional ? placeholders, adds the parameters in the same order, runs the
' query, and disposes the command and connection in Finally. Several methods take defaults from
' the web session: "IndentOutletCode" when no outlet code is passed, and "HoCode" as the hospital
' filter when GetHospitalSettings reports a central hospital. On an exception a method logs the
' class, method, message and request URL through AppSettings.SaveTextToFile, then returns Nothing,
' or a fixed value for the Boolean checks.
Option Strict Off

Imports System
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Web

Partial Public Class IndentDAL

#Region "Get Stores"

    ''' <summary>
    ''' Lists stores that have an outlet approval, each with its description, sorted by description.
    ''' Each filter is optional and is applied only when it is non-blank after trimming, so with all
    ''' three blank every approved store is returned. DISTINCT collapses a store approved for
    ''' several outlets into a single row.
    ''' </summary>
    Public Function GetStores(Optional storeCode As String = "",
                              Optional storeWord As String = "",
                              Optional OutletCode As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        Dim setting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Dim strSQL As String = "", strWhere As String = ""
        Try
            con.ConnectionString = setting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSQL = " SELECT DISTINCT OUTLETSTOREAPPROVAL.ST_CODE StoreCode,PSTPARAM.PSC_DESC StoreDesc "
            strSQL += "FROM OUTLETSTOREAPPROVAL,PSTPARAM "
            strSQL += "WHERE OUTLETSTOREAPPROVAL.ST_CODE=PSTPARAM.ST_CODE "

            ' OleDb binds ? by position, not by name, so each AddWithValue must run in the same
            ' order its placeholder is appended; reordering these blocks without moving the
            ' parameter lines would bind values to the wrong columns.
            If storeCode.Trim.Length > 0 Then
                strSQL = strSQL & " AND PSTPARAM.ST_CODE=?"
                cmd.Parameters.AddWithValue("ST_CODE", storeCode.Trim())
            End If

            If OutletCode.Trim.Length > 0 Then
                strSQL = strSQL & " AND OUTLETSTOREAPPROVAL.OU_CODE=?"
                cmd.Parameters.AddWithValue("OU_CODE", OutletCode.Trim())
            End If

            If storeWord.Trim.Length > 0 Then
                strSQL = strSQL & " AND UPPER(PSTPARAM.PSC_DESC) LIKE  ? "
                ' Gives a case-insensitive substring match, since both sides are uppercased and
                ' the word is wrapped in %: " main " becomes "%MAIN%" and matches both "Main
                ' Store" and "DOMAIN".
                cmd.Parameters.AddWithValue("PSC_DESC", "%" & storeWord.Trim().ToUpper() & "%")
            End If
            strSQL = strSQL & " order by PSTPARAM.PSC_DESC"
            cmd.CommandText = strSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure callers get Nothing rather than an empty table, so they must check the
            ' result before reading rows.
            Return Nothing
        Finally
            ' Finally runs on every path, including the Return statements in Try and Catch, so the
            ' connection is released even when Nothing is returned.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "Get ItemRequisitionQOH"

    ''' <summary>
    ''' Returns a quantity on hand for the store as a string, taken from the first value the query
    ''' yields. NVL turns a null quantity into 0, and the join to MEDDESC keeps only stock rows
    ''' whose item exists there. When no row matches, ExecuteScalar yields Nothing and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function GetRequisitionQOH(storeCode As String) As String
        Dim setting As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSQL As String = ""
        Try
            con.ConnectionString = setting.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            strSQL = " SELECT NVL(PSTMEDDETL.ITN_QOH,0) FROM PSTMEDDETL,MEDDESC WHERE PSTMEDDETL.IT_CODE=MEDDESC.IT_CODE AND PSTMEDDETL.ST_CODE =?  "
            ' If(storeCode, String.Empty) sends an empty string rather than a null parameter value
            ' when storeCode is Nothing.
            cmd.Parameters.AddWithValue("ST_CODE", If(storeCode, String.Empty))
            ' For a central hospital, rows are also limited to the hospital code in session
            ' "HoCode"; that entry must exist, because ToString on a missing entry throws and the
            ' method then returns Nothing.
            If GetHospitalSettings().CentralHospital = True Then
                strSQL = strSQL & " AND PSC_MHCODE=? "
                cmd.Parameters.AddWithValue("PSC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            cmd.CommandText = strSQL
            Dim QOH As Object = cmd.ExecuteScalar()
            ' Under Option Strict Off, CType turns the numeric scalar into its string form, so
            ' 12.5 becomes "12.5", while a Nothing result stays Nothing.
            Return CType(QOH, String)
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "Get Auto Store Requisition Date"

    ''' <summary>
    ''' Returns the approval rows that link one store to one outlet, with the store and outlet
    ''' descriptions and the last store requisition date. Unlike GetStores, both filters are always
    ''' applied; a Nothing argument fails at Trim, and the method then logs the error and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetAutoRequistionDate(storeCode As String, OutletCode As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim setting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Dim strSQL As String = "", strWhere As String = ""
        Try
            con.ConnectionString = setting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSQL = " SELECT  OUTLETSTOREAPPROVAL.ST_CODE STORECODE,PSTPARAM.PSC_DESC STOREDESC, "
            ' TO_CHAR formats the date in SQL, so the column reaches the DataTable as dd/MM/yyyy
            ' text, not as a date value.
            strSQL += " TO_CHAR(OUTLETSTOREAPPROVAL.OUD_LASTSTOREREQDT,'dd/MM/yyyy') OUD_LASTSTOREREQDT, "
            strSQL += " OUTLETSTOREAPPROVAL.OU_CODE,OUTLET.OUC_DESC  "
            strSQL += " FROM OUTLETSTOREAPPROVAL,PSTPARAM,OUTLET "
            strSQL += " WHERE OUTLETSTOREAPPROVAL.ST_CODE=PSTPARAM.ST_CODE "
            strSQL += " AND OUTLETSTOREAPPROVAL.OU_CODE=OUTLET.OU_CODE "

            strSQL = strSQL & " AND PSTPARAM.ST_CODE=?"
            cmd.Parameters.AddWithValue("ST_CODE", storeCode.Trim())
            strSQL = strSQL & " AND OUTLETSTOREAPPROVAL.OU_CODE=?"
            cmd.Parameters.AddWithValue("OU_CODE", OutletCode.Trim())
            strSQL += " ORDER BY PSTPARAM.PSC_DESC "

            cmd.CommandText = strSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "Get Outlet Settings"
    ''' <summary>
    ''' Loads one outlet's indent flags into an IndentOutletSettingsDto. The outlet code comes from
    ''' OuCode, or from session "IndentOutletCode" when OuCode is empty. For a central hospital
    ''' only, the hospital code comes from Clinic, or from session "HoCode" when Clinic is empty. If
    ''' no row matches, the newly created DTO is returned unchanged; if several rows match, the loop
    ''' overwrites each field, so the last row wins.
    ''' </summary>
    Public Function GetOutletSettings(Optional OuCode As String = "", Optional Clinic As String = "") As IndentOutletSettingsDto
        Dim setting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim outletSettings As New IndentOutletSettingsDto()
        Try
            Con.ConnectionString = setting.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            ' NVL supplies 'N' for missing flags and 0 for missing day counts, so the IsDBNull
            ' checks below matter only for the columns without NVL, such as OUC_DESC and
            ' OUC_CNTRCODE.
            strSQL = " SELECT OU_CODE,OUC_DESC,NVL(OUC_ZEROSTOCKITEM,'N') ZEROSTOCKITEM,NVL(OUC_REQPRIORITY,'N') OUC_REQPRIORITY,  "
            strSQL += " NVL(OUC_REQ_OUTLETITEM,'N')  OUC_REQ_OUTLETITEM,NVL(OUC_DIRECTDEPTISSUEMARK,'N') OUC_DIRECTDEPTISSUEMARK, "
            strSQL += " NVL(OUC_STOCK,'N')  OUC_STOCK,NVL(OUN_EXPALERTDAYS,0) OUN_EXPALERTDAYS,NVL(OUN_STREREQDAYS,0) OUN_STREREQDAYS,"
            strSQL += "NVL(OUC_MULTIREQ,'N') OUC_MULTIREQ,OUC_CNTRCODE,NVL(Ouc_Directconsumptionmark,'N') Ouc_Directconsumptionmark   "
            strSQL += " FROM OUTLET WHERE 1=1  "

            If OuCode.Length = 0 Then
                strSQL = strSQL & " AND OU_CODE =?  "
                cmd.Parameters.AddWithValue("OU_CODE", HttpContext.Current.Session("IndentOutletCode").ToString().Trim())
            Else
                strSQL = strSQL & " AND OU_CODE =?  "
                cmd.Parameters.AddWithValue("OU_CODE", OuCode.Trim())
            End If

            If GetHospitalSettings().CentralHospital = True Then
                If Clinic.Length = 0 Then
                    strSQL = strSQL & " AND OUC_MHCODE=? "
                    cmd.Parameters.AddWithValue("OUC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
                Else
                    strSQL = strSQL & " AND OUC_MHCODE=? "
                    cmd.Parameters.AddWithValue("OUC_MHCODE", Clinic.Trim())
                End If
            End If

            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                While (dr.Read)
                    If Not dr.IsDBNull(0) Then
                        ' GetValue returns Object, which Option Strict Off converts implicitly to
                        ' the type of the DTO property.
                        outletSettings.OutletCode = dr.GetValue(0)
                    End If
                    If Not dr.IsDBNull(1) Then
                        outletSettings.OutletName = dr.GetValue(1)
                    End If
                    If Not dr.IsDBNull(2) Then
                        ' ZeroStock is true for any value other than "N", whereas the flags below
                        ' are true only for "Y".
                        outletSettings.ZeroStock = IIf(dr.GetString(2) = "N", False, True)
                    End If
                    If Not dr.IsDBNull(3) Then
                        outletSettings.OutletPriority = dr.GetValue(3)
                    End If
                    If Not dr.IsDBNull(4) Then
                        ' These flags are stored as text: the Boolean from IIf is converted with
                        ' CType to "True" or "False", so callers compare strings, not Boolean
                        ' values.
                        outletSettings.OutletItemReq = CType(IIf(dr.GetString(4) = "Y", True, False), String)
                    End If
                    If Not dr.IsDBNull(5) Then
                        outletSettings.OutletDirectIssue = CType(IIf(dr.GetString(5) = "Y", True, False), String)
                    End If
                    If Not dr.IsDBNull(6) Then
                        outletSettings.OutletStockable = CType(IIf(dr.GetString(6) = "Y", True, False), String)
                    End If
                    If Not dr.IsDBNull(7) Then
                        ' Day counts pass through a string before CInt, so a NUMBER of 30 becomes
                        ' "30" and then 30; a fractional value such as 2.5 is rounded by CInt to
                        ' 2.
                        outletSettings.OutletMedExpiry = CInt(CType(dr.GetValue(7), String))
                    End If
                    If Not dr.IsDBNull(8) Then
                        outletSettings.OutletReqDays = CInt(CType(dr.GetValue(8), String))
                    End If
                    If Not dr.IsDBNull(9) Then
                        outletSettings.OutletMultiReq = dr.GetValue(9)
                    End If
                    If Not dr.IsDBNull(10) Then
                        outletSettings.countercode = dr.GetValue(10)
                    End If
                    If Not dr.IsDBNull(11) Then
                        outletSettings.OutletDirectConsumption = CType(IIf(dr.GetString(11) = "Y", True, False), String)
                    End If

                End While
            End Using
            Con.Close()
            Return outletSettings
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
#End Region

#Region "CheckForOutletItemStockMaximum"
    ''' <summary>
    ''' Returns False when the requested quantity fits under the item's configured maximum at the
    ''' outlet, and True otherwise. The query returns a row only when the item has a positive
    ''' maximum and request plus quantity on hand plus pending quantity stays at or below it. With a
    ''' maximum of 100, 40 on hand and 20 pending, a request of 30 gives 90, a row, and False; a
    ''' request of 50 gives 110, no row, and True. An item with no positive maximum also yields
    ''' True.
    ''' </summary>
    Public Function CheckForOutletItemStockMaximum(ReqQty As String, ItCode As String, OuCode As String) As Boolean
        Dim setting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSQL As String = ""
        Dim Dt As New DataTable
        Try
            con.ConnectionString = setting.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSQL = " SELECT PHAMEDDETL.IT_CODE, PHAMEDDETL.OU_CODE,NVL(ITN_MAXQTY,0) ITN_MAXQTY, NVL(QTY,0) PEND_QTY, NVL(ITN_QOH,0) QOH, "
            strSQL += " NVL(ITN_MAXQTY,0)-(NVL(ITN_QOH,0)+NVL(QTY,0)) TOTAL FROM PHAMEDDETL,VW_ITEMPENDINGMARKQTY "
            ' The (+) marks an Oracle outer join, so an item with no entry in
            ' VW_ITEMPENDINGMARKQTY is still returned, and NVL(QTY,0) counts its pending quantity
            ' as zero.
            strSQL += " WHERE PHAMEDDETL.IT_CODE=VW_ITEMPENDINGMARKQTY.IT_CODE(+) "
            strSQL += " AND PHAMEDDETL.OU_CODE=VW_ITEMPENDINGMARKQTY.OU_CODE(+) "
            strSQL = strSQL & " AND PHAMEDDETL.IT_CODE=? "
            cmd.Parameters.AddWithValue("IT_CODE", If(ItCode, String.Empty))
            strSQL = strSQL & " AND PHAMEDDETL.OU_CODE=? "
            cmd.Parameters.AddWithValue("OU_CODE", If(OuCode, String.Empty))
            strSQL += " AND NVL(ITN_MAXQTY,0)>0 "
            Dim reqQuantity As Decimal = 0
            ' A blank or Nothing ReqQty counts as 0; otherwise it is parsed with the invariant
            ' culture, so the decimal separator must be a period, as in "12.5".
            If Not String.IsNullOrWhiteSpace(ReqQty) Then
                reqQuantity = Decimal.Parse(ReqQty.Trim(), Globalization.CultureInfo.InvariantCulture)
            End If
            ' The request parameter is added here, after IT_CODE and OU_CODE and before
            ' PHC_MHCODE, which matches where its ? sits in the SQL text.
            strSQL = strSQL & " AND  ( ? + NVL(ITN_QOH,0) + NVL (QTY, 0) ) <=  NVL (ITN_MAXQTY, 0) "
            cmd.Parameters.AddWithValue("REQ_QTY", reqQuantity)
            If GetHospitalSettings().CentralHospital = True Then
                strSQL = strSQL & " AND  PHAMEDDETL.PHC_MHCODE = ? "
                cmd.Parameters.AddWithValue("PHC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using
            ' A returned row means the combined quantity fits under the maximum, so the method
            ' answers False, meaning the maximum is not exceeded.
            If Dt.Rows.Count > 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure, including an unparsable ReqQty, returns True, so the order is not
            ' treated as fitting under the maximum.
            Return True
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "Get pharmacy Settings"
    ''' <summary>
    ''' Loads pharmacy parameters for one outlet, joined to the outlet name, choosing outlet and
    ''' hospital codes the same way GetOutletSettings does. An unset zero-stock flag defaults to 'Y'
    ''' here, while direct issue defaults to 'N'. Each flag becomes true only for "Y"; direct issue
    ''' is kept as the string "True" or "False", while zero stock is assigned the Boolean from IIf.
    ''' </summary>
    Public Function GetPharmacySettings(Optional OuCode As String = "", Optional Clinic As String = "") As PharmacySettingsDto
        Dim setting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim pharmacySettings As New PharmacySettingsDto()
        Try
            Con.ConnectionString = setting.GetConnectionString()
            Con.Open()
            cmd.Connection = Con
            strSQL = " SELECT PHAPARAM.OU_CODE,OUC_DESC,NVL(PHC_DIRECTDEPTISSUEMARK,'N') PHC_DIRECTDEPTISSUEMARK,NVL(PHC_ZEROSTOCKITEM,'Y') PHC_ZEROSTOCKITEM FROM PHAPARAM,OUTLET WHERE PHAPARAM.OU_CODE=OUTLET.OU_CODE "
            If OuCode.Length = 0 Then
                strSQL = strSQL & " AND PHAPARAM.OU_CODE =?  "
                cmd.Parameters.AddWithValue("OU_CODE", HttpContext.Current.Session("IndentOutletCode").ToString().Trim())
            Else
                strSQL = strSQL & " AND PHAPARAM.OU_CODE =?  "
                cmd.Parameters.AddWithValue("OU_CODE", OuCode.Trim())
            End If

            If GetHospitalSettings().CentralHospital = True Then
                If Clinic.Length = 0 Then
                    strSQL = strSQL & " AND PHC_MHCODE=? "
                    cmd.Parameters.AddWithValue("PHC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
                Else
                    strSQL = strSQL & " AND PHC_MHCODE=? "
                    cmd.Parameters.AddWithValue("PHC_MHCODE", Clinic.Trim())
                End If
            End If

            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                While (dr.Read)
                    If Not dr.IsDBNull(0) Then
                        pharmacySettings.OutletCode = dr.GetValue(0)
                    End If
                    If Not dr.IsDBNull(1) Then
                        pharmacySettings.OutletName = dr.GetValue(1)
                    End If
                    If Not dr.IsDBNull(2) Then
                        pharmacySettings.PharmacyDirectIssue = CType(IIf(dr.GetString(2) = "Y", True, False), String)
                    End If
                    If Not dr.IsDBNull(3) Then
                        pharmacySettings.PharmacyZeroStock = IIf(dr.GetString(3) = "Y", True, False)
                    End If
                    ' PharmacyCount is set to 1 only inside the loop, so it keeps whatever the new
                    ' DTO holds when the outlet has no PHAPARAM row, which lets callers tell a
                    ' configured pharmacy from an empty result.
                    pharmacySettings.PharmacyCount = 1
                End While
            End Using

            Con.Close()
            Return pharmacySettings
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
#End Region

#Region "CheckforCancelDeptIssue"

    ''' <summary>
    ''' Reports whether the department issue with serial number Imc_Slno is marked cancelled: it
    ''' returns True when at least one DEPTISSUEMAST row with that number has IMC_CANCEL = 'Y'. NVL
    ''' makes a null flag count as not cancelled. On an exception the open transaction is rolled
    ''' back and the method returns False, the same answer as for an issue that is not cancelled.
    ''' </summary>
    Public Function CheckforCancelDeptIssue(Imc_Slno As String) As Boolean
        Dim transaction As OleDbTransaction = Nothing
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim setting As New AppSettings
        Dim VersionCnt As Integer = 0

        Dim strSQL As String = "", strSQL1 As String = ""
        Dim insertquery As String = ""
        Dim OrderQuery As String = ""

        Try
            con.ConnectionString = setting.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Once a local transaction is open on an OleDb connection, every command executed on
            ' it must have its Transaction property set, or execution throws; the next line sets
            ' it for that reason.
            transaction = con.BeginTransaction()
            cmd.Transaction = transaction
            strSQL = "  SELECT COUNT(*) FROM  DEPTISSUEMAST WHERE NVL(IMC_CANCEL,'N')='Y' AND  IMC_SLNO = ?  "
            cmd.Parameters.AddWithValue("IMC_SLNO", If(Imc_Slno, String.Empty))
            cmd.CommandText = strSQL
            ' Option Strict Off converts the COUNT(*) result implicitly to Integer.
            VersionCnt = cmd.ExecuteScalar()
            If VersionCnt > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If transaction IsNot Nothing Then
                If transaction IsNot Nothing Then transaction.Rollback()
            End If
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

#End Region

#Region "GetItemStockDetailsByItemCodeForRateEditing"
    ''' <summary>
    ''' Lists the stock batches of one item at one outlet, with purchase rate, MRP, tax, supplier
    ''' and document details, the item's margin and the outlet name. Only batches with a positive
    ''' ITN_QTY or ITN_LOOSE are returned. The hospital code filter is applied on every call, not
    ''' only for a central hospital, and Convert.ToString turns a missing "HoCode" session entry
    ''' into an empty string instead of throwing.
    ''' </summary>
    Public Function GetItemStockDetailsByItemCodeForRateEditing(ItemCode As String, OutletCode As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim setting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Dim strSQL As String = ""
        Try
            con.ConnectionString = setting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSQL = " SELECT   PHAMEDSTOCK.ITD_EXPDATE, "
            strSQL += "   PHAMEDSTOCK.ITC_PURTYPE, "
            strSQL += "   PHAMEDSTOCK.ITN_PRATE, "
            strSQL += "   PHAMEDSTOCK.ITC_MRPTYPE, "
            strSQL += "   NVL(PHAMEDSTOCK.ITN_MRP,0) ITN_MRP, "
            strSQL += "   NVL(PHAMEDSTOCK.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            strSQL += "   PHAMEDSTOCK.TX_CODE, "
            strSQL += "   PHAMEDSTOCK.SU_CODE, "
            strSQL += "   PHAMEDSTOCK.ITC_DOCNO, "
            strSQL += "   PHAMEDSTOCK.ITD_DOCDT, "
            strSQL += "   PHAMEDSTOCK.ITC_DOCTYPE, "
            strSQL += "   PHAMEDSTOCK.ITC_SLNO, "
            strSQL += "   PHAMEDSTOCK.ITC_BATCHNO, "
            strSQL += "   PHAMEDSTOCK.ITN_QTY, "
            strSQL += "   PHAMEDSTOCK.ITN_LOOSE, "
            strSQL += "   PHAMEDSTOCK.ITN_STRIP, "
            strSQL += "   PHAMEDSTOCK.ITN_PACK, "
            strSQL += "   TAX.TXC_DESC, "
            strSQL += "   MEDDESC.ITN_MARGIN, "
            strSQL += "   OUTLET.OU_CODE, "
            strSQL += "   OUTLET.OUC_DESC "
            strSQL += "   FROM PHAMEDSTOCK,TAX,MEDDESC,OUTLET  "
            ' These are inner joins, so a stock batch whose TX_CODE has no TAX row, or whose item
            ' or outlet is missing from MEDDESC or OUTLET, is left out of the result.
            strSQL += "   WHERE PHAMEDSTOCK.TX_CODE=TAX.TX_CODE "
            strSQL += "   AND PHAMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "
            strSQL += "   AND PHAMEDSTOCK.OU_CODE=OUTLET.OU_CODE "
            strSQL = strSQL & "   AND PHAMEDSTOCK.IT_CODE=? "
            cmd.Parameters.AddWithValue("IT_CODE", If(ItemCode, String.Empty))
            strSQL = strSQL & "   AND PHAMEDSTOCK.OU_CODE=? "
            cmd.Parameters.AddWithValue("OU_CODE", If(OutletCode, String.Empty))
            strSQL = strSQL & "   AND PHAMEDSTOCK.PHC_MHCODE=? "
            cmd.Parameters.AddWithValue("PHC_MHCODE", Convert.ToString(HttpContext.Current.Session("HoCode")))
            strSQL += "   AND ( PHAMEDSTOCK.ITN_QTY > 0 OR PHAMEDSTOCK.ITN_LOOSE > 0 )   "

            cmd.CommandText = strSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

End Class
