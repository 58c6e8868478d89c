' Reads and writes department stock consumption records in an Oracle database through OleDb. The
' reads cover serial and DEC_NO numbering, item break quantity, stock batch details and patient
' name. InsertStockConsum copies a matching stock row into a consumption detail row, and
' InsertPatientConsum writes a consumption master row. Every method opens its own connection from
' AppSettings, runs one statement and disposes the command and connection in Finally, so no
' connection or transaction spans two calls. Outlet, head-office and user codes come from the
' ASP.NET session, so callers need a live request with those entries set. Failures are logged
' through SaveTextToFile and returned as Nothing for reads or False for inserts, so callers must
' test the result.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IndentDAL

    ''' <summary>
    ''' Returns a one-row table whose Slno column holds the result of the database function
    ''' Gen_Consumptionslno. Central hospitals call it with the year and mhcode, and others call it
    ''' with the year alone, so the database must provide both forms of the function.
    ''' </summary>
    Public Function GenStockConsumSlno(ByVal yr As String, ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon

            ' The central-hospital flag is read from GetHospitalSettings on every call, so a
            ' settings change alters the numbering path without any restart of this class.
            If GetHospitalSettings().CentralHospital = True Then
                strSql = "Select Gen_Consumptionslno(?,?) Slno From Dual"
                ' OleDb binds "?" placeholders by position, not by name, so the year must be added
                ' before mhcode to match the function's argument order.
                oCmd.Parameters.AddWithValue("?", yr)
                oCmd.Parameters.AddWithValue("?", mhcode)
            Else
                strSql = "Select Gen_Consumptionslno(?) Slno From Dual"
                oCmd.Parameters.AddWithValue("?", yr)
            End If
            oCmd.CommandText = strSql

            ' The Using block closes the reader before the connection is closed, and Load copies
            ' every row into the table so the data stays usable after disposal.
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and the request's raw URL;
            ' the caller only receives Nothing and never sees the exception.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads LAN_DECSLNO for the year and adds one, so a stored '17' comes back as '18' in a single
    ''' unnamed column. A year with no LASTSLNO row gives an empty table, not Nothing, while a
    ''' non-numeric value makes to_number fail and ends in the Catch.
    ''' </summary>
    Public Function GetStockConsumLastSlno(ByVal yr As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            ' Doubling each apostrophe keeps a quote inside the year string from closing the SQL
            ' literal early.
            strSql = "select to_char(to_number(LAN_DECSLNO)+1) from LASTSLNO where  LA_YEAR='" & Replace(yr, "'", "''") & "'"
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    Public Function GetStockConsumDec_No(ByVal finyr As String) As DataTable ' for getting max department issue number.
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            ' Central hospitals take the number from FN_GETBILLNOST with the code 'CON' and the
            ' session HoCode. A missing HoCode entry makes ToString throw, so the method returns
            ' Nothing.
            If GetHospitalSettings().CentralHospital = True Then
                strSql = " select FN_GETBILLNOST('CON','" & Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "') from DUAL "
            Else
                ' Takes the highest DEC_NO in the current financial year and adds one, formatted
                ' to six digits. For example, '000041' becomes 42 and is returned as ' 000042'
                ' with Oracle's leading sign space. With no rows, NVL supplies '000000', so the
                ' first number is ' 000001'.
                strSql = "SELECT TO_CHAR(TO_NUMBER(NVL(MAX(DEC_NO),'000000'))+1,'000000') FROM DEPTCONSUMPTIONMAST WHERE DEC_FINYEAR=(SELECT FN_GETFINYEAR(SYSDATE) FROM DUAL) "
            End If
            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the LA_YEAR rows in Lastslnophbilyearly for the year, limited to module 'INC' and
    ''' transaction 'CON'. An empty table means no yearly row exists for that year.
    ''' </summary>
    Public Function GetstockConsumLA_Year(ByVal yr As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            strSql = "select LA_YEAR from Lastslnophbilyearly where LA_YEAR='" & Replace(yr, "'", "''") & "' And Lnc_Module = 'INC' And Lnc_Trans = 'CON'"
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query with the same filters as GetstockConsumLA_Year, so both methods return
    ''' identical tables for the same year.
    ''' </summary>
    Public Function GetstockLAyear(ByVal yr As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            strSql = "select LA_YEAR from Lastslnophbilyearly where LA_YEAR='" & Replace(yr, "'", "''") & "' And Lnc_Module = 'INC' And Lnc_Trans = 'CON'"
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts consumption detail rows with INSERT ... SELECT, taking most values from the matching
    ''' PHAMEDSTOCK row rather than from the arguments. Only ItemCode, item_batch, QtyConsum,
    ''' remarks, dec_no, dec_slno, Amount, Doctype, itc_docno and itc_slno reach the SQL.
    ''' </summary>
    Public Function InsertStockConsum(ByVal ItemCode As String, ByVal item_batch As String, ByVal QtyConsum As String, ByVal remarks As String, ByVal dec_no As String, ByVal dec_slno As String, ByVal docdte As String, ByVal Bqty As String, ByVal Amount As String, ByVal Cfinyear As String, ByVal Doctype As String, ByVal itc_docno As String, ByVal itc_slno As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strSql As String = "", trans As OleDbTransaction

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            ' The transaction wraps a single statement, so the insert is committed or rolled back
            ' as one unit.
            trans = oCon.BeginTransaction
            oCmd.Transaction = trans

            'Dept Consump detl 
            strSql = " insert into deptconsumptiondetl(OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,IT_CODE,ITC_DOCNO,ITD_DOCDT,ITC_DOCTYPE,  "
            strSql = strSql & "ITC_SLNO,ITD_EXPDATE,DCN_QTY,DCN_LOOSE,DCN_QOH,ITN_PRATE,ITC_PURTYPE,ITN_MRP,ITN_ACTMRP,ITC_MRPTYPE,  "
            strSql = strSql & "ITN_STRIP,ITN_PACK,SU_CODE,TX_CODE,ITN_ORIGINALMRP,DCN_AMOUNT,DCC_CANCEL,ITC_BATCHNO,MCC_STOCKABLE,CONSUMREMARK ,Dtc_Mhcode ,txn_salper ,mcc_batchrqd )  "
            ' OU_CODE comes from the trimmed session IndentOutletCode, and DED_DATE is the
            ' database sysdate rather than any date passed in.
            strSql = strSql & " select  " & "'" & Replace(HttpContext.Current.Session("IndentOutletCode").ToString.Trim, "'", "''") & "'" & " ,  '" & Replace(dec_no, "'", "''") & "',  "
            strSql = strSql & "  '" & Replace(dec_slno, "'", "''") & "',sysdate , '" & Replace(ItemCode.Trim, "'", "''") & "',   phamedstock.ITC_DOCNO ,phamedstock.ITD_DOCDT , phamedstock.ITC_DOCTYPE, phamedstock.ITC_SLNO  ,   "
            ' Val reads only the leading number and is inlined as a numeric literal, so "12.5"
            ' inserts 12.5, "3 strips" inserts 3, and "abc" inserts 0. DCN_QOH records the stock's
            ' current ITN_QTY, while DCN_LOOSE and ITN_ACTMRP are fixed at 0.
            strSql = strSql & "  phamedstock.ITD_EXPDATE , " & Val(QtyConsum) & "  , 0 ,phamedstock.ITN_QTY , phamedstock.ITN_PRATE , phamedstock.ITC_PURTYPE,phamedstock.ITN_MRP,0,phamedstock.ITC_MRPTYPE,phamedstock.ITN_STRIP,phamedstock.ITN_PACK  , "
            ' DCC_CANCEL is fixed at 'N' and MCC_STOCKABLE at 'Y'. Dtc_Mhcode takes the session
            ' HoCode, and CStr turns a missing entry into an empty string instead of throwing.
            strSql = strSql & " phamedstock.SU_CODE ,phamedstock.TX_CODE ,phamedstock.ITN_ORIGINALMRP ,  " & Val(Amount) & " , 'N', phamedstock.ITC_BATCHNO ,'Y','" & Replace(remarks, "'", "''") & "' , '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            strSql = strSql & ",TAX.TXN_SALPER, MEDCATEGORY.MCC_BATCHRQD"
            ' Comma joins with the conditions below link stock to meddesc by item, meddesc to
            ' medcategory by category, and stock to tax by tax code. A stock row missing any of
            ' these partners is dropped.
            strSql = strSql & "  from  phamedstock, medcategory, meddesc, tax  "
            strSql = strSql & " where phamedstock.it_code = '" & Replace(ItemCode, "'", "''") & "' and phamedstock.ITC_BATCHNO  = '" & Replace(item_batch, "'", "''") & "'  and phamedstock.ou_code = '" & Replace(CStr(HttpContext.Current.Session("IndentOutletcode")), "'", "''") & "' "
            strSql = strSql & "    AND meddesc.mc_code = MEDCATEGORY.MC_CODE "
            strSql = strSql & " AND tax.tx_code = phamedstock.tx_code "
            strSql = strSql & " and phamedstock.it_code  = meddesc.it_code  "
            ' Document type, number and serial narrow the source to the chosen stock entry. If
            ' several stock rows still match, each one produces its own detail row.
            strSql = strSql & "and phamedstock.ITC_DOCTYPE ='" & Replace(Doctype, "'", "''") & "' and  phamedstock.ITC_DOCNO = '" & Replace(itc_docno, "'", "''") & "' and  phamedstock.ITC_SLNO = '" & Replace(itc_slno, "'", "''") & "' "

            oCmd.CommandText = strSql
            ' The affected-row count is not checked, so when no stock row matches, the statement
            ' inserts nothing and the method still commits and returns True.
            oCmd.ExecuteNonQuery()
            trans.Commit()
            oCon.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if the failure comes before BeginTransaction, for
            ' example on Open, so the rollback is skipped in that case.
            If trans IsNot Nothing Then trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns ITN_BREAKQTY for the item from MEDDESC. An unknown item code gives an empty table,
    ''' which callers must tell apart from the Nothing returned on error.
    ''' </summary>
    Public Function GetStockConsumBQty(ByVal itemcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            strSql = "select ITN_BREAKQTY from  MEDDESC where  IT_CODE='" & Replace(itemcode, "'", "''") & "'"
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up one stock entry for the session outlet by item, batch, document type, document
    ''' number and serial, returning its pack sizes, quantities, MRP and type fields.
    ''' </summary>
    Public Function GetStockConsumPhamedDetails(ByVal itemcode As String, ByVal batch As String, ByVal itc_doctype As String, ByVal itc_docno As String, ByVal itc_slno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            ' DECODE with NVL turns both a null and a zero strip or pack size into 1: null gives
            ' 1, 0 gives 1, and 10 stays 10. This gives callers a non-zero value to divide by.
            strSql = " SELECT       DECODE(NVL(PHAMEDSTOCK.Itn_Strip,1),0,1,NVL(PHAMEDSTOCK.Itn_Strip,1)) ITN_STRIP,   "
            strSql = strSql & "       DECODE(NVL(PHAMEDSTOCK.ITN_PACK,1),0,1,NVL(PHAMEDSTOCK.ITN_PACK,1)) ITN_PACK,    "
            strSql = strSql & "       PHAMEDSTOCK.ITN_QTY,     "
            strSql = strSql & "       PHAMEDSTOCK.ITN_LOOSE,   "
            strSql = strSql & "       PHAMEDSTOCK.ITN_MRP,     "
            strSql = strSql & "       PHAMEDSTOCK.ITC_PURTYPE, "
            strSql = strSql & "       PHAMEDSTOCK.ITC_MRPTYPE, "
            strSql = strSql & "       PHAMEDSTOCK.ITC_DOCTYPE, "
            strSql = strSql & "       PHAMEDSTOCK.ITC_DOCNO,   "
            strSql = strSql & "       ITC_SLNO                 "
            strSql = strSql & "  FROM PHAMEDSTOCK              "
            strSql = strSql & " WHERE  OU_CODE  = '" & Replace(CStr(HttpContext.Current.Session("IndentOutletCode")), "'", "''") & "'  AND IT_CODE = '" & Replace(itemcode, "'", "''") & "' "
            ' A blank batch is matched against rows whose trimmed batch is null, which covers
            ' missing and all-space batch numbers. Otherwise both sides are trimmed before
            ' comparing, so stored padding does not prevent a match.
            If batch.Trim() = "" Then
                strSql = strSql & " AND Trim(ITC_BATCHNO) IS NULL  "
            Else
                strSql = strSql & " AND Trim(ITC_BATCHNO) = '" & Replace(batch.Trim(), "'", "''") & "'  "
            End If
            strSql = strSql & " and PHAMEDSTOCK.ITC_DOCTYPE='" & Replace(itc_doctype, "'", "''") & "' "
            strSql = strSql & " and PHAMEDSTOCK.ITC_DOCNO = '" & Replace(itc_docno, "'", "''") & "' AND  PHAMEDSTOCK.ITC_SLNO = '" & Replace(itc_slno, "'", "''") & "'  "
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            ' The generated SQL is logged first without an exception, then the usual method entry,
            ' so a failing query can be rerun by hand.
            objAppSettings.SaveTextToFile(strSql, Nothing, "", "")
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's name with initcap applied, so 'ABC DEF' comes back as 'Abc Def'. An
    ''' unknown pt_no gives an empty table.
    ''' </summary>
    Public Function GetPatient(ByVal ptno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSql As String = "" : Dim nErrNum As String = ""
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim dt As New DataTable
        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oCon
            strSql = "Select initcap(PTC_PTNAME)PTC_PTNAME  from  patient where  pt_no='" & Replace(ptno, "'", "''") & "'"
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the consumption master row for dec_no and dec_slno, with the amount, the session
    ''' user, the financial year and an optional patient number. It uses its own transaction, so it
    ''' does not commit together with the detail rows from InsertStockConsum.
    ''' </summary>
    Public Function InsertPatientConsum(ByVal ItemCode As String, ByVal item_batch As String, ByVal QtyConsum As String, ByVal remarks As String, ByVal dec_no As String, ByVal dec_slno As String, ByVal docdte As String, ByVal Bqty As String, ByVal Amount As String, ByVal Cfinyear As String, Optional ByVal Pt_No As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strSql As String = "", trans As OleDbTransaction

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            trans = oCon.BeginTransaction
            oCmd.Transaction = trans

            'Dept Consump mast 0
            strSql = "  insert into deptconsumptionmast(OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,DEN_AMOUNT,DEC_CANCEL,US_CODE,DEC_FINYEAR,PT_NO  "
            ' This test decides whether the Dec_Mhcode column is listed, and the matching test
            ' below decides whether its value is appended. Both must stay in step, or the column
            ' and value counts differ and the insert fails.
            If HttpContext.Current.Session("HoCode") <> "" Then
                strSql = strSql + ",  Dec_Mhcode) values   "
            Else
                strSql = strSql + " ) values  "
            End If


            strSql = strSql + "(  '" & Replace(CStr(HttpContext.Current.Session("IndentOutletCode")), "'", "''") & "' , '" & Replace(dec_no, "'", "''") & "' " & " , '" & Replace(dec_slno, "'", "''") & "' , sysdate ,   "
            ' Amount passes through Val, so non-numeric text stores 0. DEC_CANCEL is fixed at 'N',
            ' and US_CODE comes from the session UserCode.
            strSql = strSql + "  " & Val(Amount) & ", 'N',   '" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "'  , '" & Replace(Cfinyear, "'", "''") & "'  ,  '" & Replace(Pt_No, "'", "''") & "'   "
            If HttpContext.Current.Session("HoCode") <> "" Then
                strSql = strSql + " ,'" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' )"
            Else
                strSql = strSql + " )"
            End If
            oCmd.CommandText = strSql
            oCmd.ExecuteNonQuery()
            ' The return value reflects only whether the statement ran without error; the count of
            ' inserted rows is not checked.
            trans.Commit()
            oCon.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
