' Provides read-only lookups of stores, pharmacies, outlets, medicines, stock batches, reorder
' levels and unmarked store-issue records as DataTables from an OLE DB database using Oracle SQL.
' Every method follows the same path: it takes a connection string from AppSettings, opens a new
' connection, builds the SQL by appending text, binds each optional filter as a positional "?"
' parameter, and loads the reader into a DataTable. On any exception a method logs the message
' with the current HTTP request's raw URL through AppSettings.SaveTextToFile and returns Nothing,
' so callers must check for Nothing as well as for an empty table. The class keeps no state
' between calls, and each method disposes its own command and connection.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Common
Imports System.Data.OleDb


''' <summary>
''' The class has no fields, so one instance can serve any number of calls in any order, and no call
''' depends on an earlier one.
''' </summary>
Public Class GeneralStoreDAL


#Region "Get data"

    ''' <summary>
    ''' GetAllStores
    ''' </summary>
    Public Function GetAllStores(Optional ByVal storeCode As String = "") As DataTable
        ' Returns StoreCode and StoreDesc for stores that pass the ST_INTENT check, sorted by
        ' description, optionally narrowed to one store code.
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            sql = "SELECT"
            sql &= " PSTPARAM.ST_CODE StoreCode,"
            sql &= " PSTPARAM.PSC_DESC StoreDesc"
            sql &= " FROM PSTPARAM"
            ' nvl maps a null ST_INTENT to 'Y', so rows with no value are listed along with rows
            ' explicitly set to 'Y'.
            sql &= " WHERE nvl(ST_INTENT,'Y') ='Y'"
            ' An empty or whitespace-only code skips the filter and lists every store. A code of
            ' Nothing throws at Trim, which ends in the Catch block and returns Nothing.
            If storeCode.Trim.Length > 0 Then
                sql &= " AND PSTPARAM.ST_CODE=?"
                ' OLE DB binds "?" markers by position, not by name, so parameters must be added
                ' in the same order their markers appear in the SQL.
                cmd.Parameters.AddWithValue("?", storeCode.Trim)
            End If
            sql &= " order by PSTPARAM.PSC_DESC"
            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' Logs the method and class names, the message and the request URL, then returns
            ' Nothing instead of rethrowing.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and failure paths. The returned table still holds
            ' its rows because Load has already read them out of the reader.
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns PharmCode, PharmName and OutLetCode for pharmacies whose PHC_STATUS is 'Y', sorted
    ''' by name, optionally narrowed to one pharmacy code.
    ''' </summary>
    Public Function GetAllPharmacies(Optional ByVal pharmCode As String = "") As DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            sql = "SELECT PHARMACY.PH_CODE PharmCode,"
            sql &= "  PHARMACY.PHC_NAME PharmName,"
            ' OutLetCode is the same OU_CODE column that the outlet-keyed queries below
            ' (GetReorderLevel, GetBatchDetailsForMedicine) filter on.
            sql &= "PHARMACY.OU_CODE OutLetCode"
            sql &= "  FROM PHARMACY "
            sql &= " WHERE PHC_STATUS='Y' "
            If pharmCode.Trim.Length > 0 Then
                sql &= " AND PHARMACY.PH_CODE=?"
                cmd.Parameters.AddWithValue("?", pharmCode.Trim)
            End If
            sql &= "  ORDER BY  PHARMACY.PHC_NAME ASC "

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns ITN_REMINLVL, ITN_REORDERQTY and ITN_QOH from PHAMEDDETL for one item at one outlet.
    ''' Both arguments are required: Nothing in either throws at Trim and leads to the logged
    ''' Nothing result.
    ''' </summary>
    Public Function GetReorderLevel(ByVal itemCode As String, ByVal outletCode As String) As DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn
            sql = "SELECT"
            sql &= " PHAMEDDETL.ITN_REMINLVL,PHAMEDDETL.ITN_REORDERQTY, PHAMEDDETL.ITN_QOH "
            sql &= " FROM PHAMEDDETL "
            sql &= " WHERE  PHAMEDDETL.OU_CODE =?"
            ' The outlet parameter is added before the item parameter because OU_CODE's marker
            ' comes first in the WHERE clause. Swapping the two AddWithValue calls would compare
            ' each code against the wrong column.
            cmd.Parameters.AddWithValue("?", outletCode.Trim().ToString())
            sql &= " AND PHAMEDDETL.IT_CODE =?"
            cmd.Parameters.AddWithValue("?", itemCode.Trim().ToString())

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists up to 20 active medicines stocked for a pharmacy, with price, pack, tax and category
    ''' columns, optionally filtered by a word in the description.
    ''' </summary>
    Public Function MedStockFromPharmecy(ByVal Str_PhCode As String, Optional ByVal MedWord As String = "") As DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            sql = "SELECT"
            sql &= " MEDDESC.ITC_DESC MedDesc,"
            sql &= " MEDDESC.IT_CODE MedCode,"
            sql &= " MEDDESC.ITC_ALIAS MedAlias,"
            sql &= " MEDDESC.ITN_LPRATE,"
            sql &= " MEDDESC.TX_CODE,"
            sql &= " MEDDESC.ITN_STRIP,"
            sql &= " MEDDESC.ITN_PACK,"
            sql &= " MEDDESC.ITC_SALTAX,"
            sql &= " MEDDESC.ITN_MRPACK,"
            sql &= " MEDDESC.ITN_MRP,"
            sql &= " TAX.TXC_DESC,"
            sql &= " TAX.TXN_PURPER,"
            sql &= " TAX.TXN_SALPER,"
            sql &= " MEDCATEGORY.MCC_STOCKABLE,"
            sql &= " MEDCATEGORY.MCC_BATCHRQD,"
            sql &= " MEDDESC.ITC_BREAKABLE,"
            sql &= " MEDDESC.ITN_BREAKQTY,"
            sql &= " MEDDESC.MC_CODE,"
            sql &= " MEDCATEGORY.MCC_ALIAS,"
            sql &= " PHAMEDDETL.ou_code"
            sql &= " FROM MEDDESC, TAX,  MEDCATEGORY,PHAMEDDETL ,  pharmacy "
            sql &= " WHERE TAX.TX_CODE = MEDDESC.TX_CODE "
            sql &= " and MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sql &= " and MEDDESC.ITC_STATUS = 'Y' "
            sql &= " and MEDDESC.it_code=PHAMEDDETL.it_code"
            ' The pharmacy code reaches the stock rows only through the outlet: pharmacy.ph_code
            ' selects pharmacy.ou_code, which must equal PHAMEDDETL.ou_code, and
            ' PHAMEDDETL.it_code then links to MEDDESC.
            sql &= " and PHAMEDDETL.ou_code=pharmacy.ou_code"
            sql &= " and pharmacy.ph_code = ?"
            ' A Nothing code is bound as an empty string, so the query runs and returns whatever
            ' rows match an empty ph_code instead of throwing.
            cmd.Parameters.AddWithValue("?", If(Str_PhCode, ""))
            If MedWord.Trim.Length > 0 Then
                ' Oracle's || operator wraps the bound value in % signs, giving a "contains"
                ' match; the word itself is never spliced into the SQL text. A % or _ typed in the
                ' word still acts as a LIKE wildcard.
                sql &= " AND MEDDESC.ITC_DESC Like '%' || ? || '%'"
                ' Only the search word is upper-cased; ITC_DESC is compared as stored. A word of
                ' Nothing throws at Trim on the line above and ends in the Catch block.
                cmd.Parameters.AddWithValue("?", MedWord.ToUpper)
            End If
            sql &= " ORDER BY MEDDESC.ITC_DESC ASC"
            ' ROWNUM is applied in an outer query so the limit is taken after sorting. With 35
            ' matches, the 20 alphabetically first descriptions come back. Filtering ROWNUM inside
            ' the inner query would pick 20 unsorted rows and only then sort them.
            sql = "SELECT * FROM (" & sql & ") WHERE ROWNUM <= 20"
            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same search as MedStockFromPharmecy, but keyed on MEDSTORE.st_code instead of a pharmacy's
    ''' outlet. Several columns get aliases here (MedRate, MedTaxCode, MedStrips and others) that
    ''' the pharmacy version leaves under their raw names, so code reading one result cannot read
    ''' the other by the same column names.
    ''' </summary>
    Public Function MedStockFromStore(ByVal Str_StoreCode As String, Optional ByVal MedWord As String = "") As DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            sql = "SELECT"
            sql &= " MEDDESC.ITC_DESC MedDesc,"
            sql &= " MEDDESC.IT_CODE MedCode,"
            sql &= " MEDDESC.ITC_ALIAS MedAlias,"
            sql &= " MEDDESC.ITN_LPRATE MedRate,"
            sql &= " MEDDESC.TX_CODE MedTaxCode,"
            sql &= " MEDDESC.ITN_STRIP MedStrips,"
            sql &= " MEDDESC.ITN_PACK MedPack,"
            sql &= " MEDDESC.ITC_SALTAX MedSaleTax,"
            sql &= " MEDDESC.ITN_MRPACK MedMRPack,"
            sql &= " MEDDESC.ITN_MRP MedMRP,"
            sql &= " TAX.TXC_DESC TaxDesc,"
            sql &= " TAX.TXN_PURPER,"
            sql &= " TAX.TXN_SALPER,"
            sql &= " MEDCATEGORY.MCC_STOCKABLE,"
            sql &= " MEDCATEGORY.MCC_BATCHRQD, "
            sql &= " MEDDESC.ITC_BREAKABLE,"
            sql &= " MEDDESC.ITN_BREAKQTY,"
            sql &= " MEDDESC.MC_CODE,"
            sql &= " MEDCATEGORY.MCC_ALIAS,"
            sql &= " medstore.st_code StoreCode"
            sql &= " FROM MEDDESC, TAX,  MEDCATEGORY,medstore"
            sql &= " WHERE TAX.TX_CODE = MEDDESC.TX_CODE"
            sql &= " AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sql &= " AND MEDDESC.ITC_STATUS = 'Y' "
            sql &= " AND MEDDESC.it_code=medstore.it_code"
            sql &= " AND medstore.st_code = ?"
            ' A Nothing store code is bound as an empty string rather than failing.
            cmd.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
            If MedWord.Trim.Length > 0 Then
                sql &= " AND MEDDESC.ITC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", MedWord.ToUpper)
            End If
            sql &= " ORDER BY MEDDESC.ITC_DESC ASC"
            ' Same outer ROWNUM wrap as the pharmacy version: at most 20 rows, taken after sorting
            ' by description.
            sql = "SELECT * FROM (" & sql & ") WHERE ROWNUM <= 20"

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

#End Region

#Region "Get Store Issue Marking Data"
    ''' <summary>
    ''' Returns store-issue header rows from SISMEDMAST that are still unmarked and not cancelled
    ''' for one outlet.
    ''' </summary>
    Public Function GetMasterDataForSRMarking(Optional ByVal Ou_Code As String = "") As DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn

            ' SlNo is numbered by descending SIC_SLNO, while the final ORDER BY is SI_NO then
            ' SID_DATE. The displayed numbers therefore follow request order, not the row order of
            ' the result.
            sql = "SELECT ROW_NUMBER() OVER(ORDER BY SIC_SLNO DESC) AS SlNo,"
            sql &= " SISMEDMAST.SIC_SLNO AS ReqNo,"
            sql &= "  SISMEDMAST.SI_NO AS IssueNo, SISMEDMAST.SID_DATE AS IssueDate,SISMEDMAST.SIC_ISSUEDBY AS IssuedBy, SISMEDMAST.SIC_RECVDBY AS ReceivedBy, SISMEDMAST.SIC_MARK AS SicMark, SISMEDMAST.OU_CODE AS OuCode"
            sql &= " FROM SISMEDMAST"
            sql &= " WHERE SISMEDMAST.SIC_MARK = 'N' AND"
            ' SIC_MARK must be exactly 'N', but a null sic_cancel counts as 'N' through nvl. A
            ' header with a null mark is therefore excluded, while one with a null cancel flag is
            ' included.
            sql &= " SISMEDMAST.OU_CODE = ? and nvl(SISMEDMAST.sic_cancel,'N') = 'N'"
            ' The outlet has no blank-means-all branch. An empty or Nothing Ou_Code is bound as an
            ' empty string and compared directly with OU_CODE.
            cmd.Parameters.AddWithValue("?", If(Ou_Code, ""))
            sql &= " ORDER BY SISMEDMAST.SI_NO,SISMEDMAST.SID_DATE"

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the unmarked detail lines of one store-issue request, joined to MEDDESC for the
    ''' description and to MEDCATEGORY for the category alias.
    ''' </summary>
    Public Function GetChildDataForSRMarkingBySlNo(ByVal SIC_SLNO As String) As DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn

            ' The window ordering matches the final ORDER BY on ITC_DESC, so Slno runs 1, 2, 3
            ' down the returned rows.
            sql = "SELECT ROW_NUMBER() OVER( ORDER BY MEDDESC.ITC_DESC) AS Slno,  SISMEDDETL.SIC_SLNO, MEDCATEGORY.MCC_ALIAS, "
            ' The expiry date comes back as a dd/mm/yyyy string, not a date, so callers must parse
            ' it before comparing dates.
            sql &= "   SISMEDDETL.ITC_BATCHNO,TO_CHAR(SISMEDDETL.ITD_EXPDATE,'dd/mm/yyyy') AS ITD_EXPDATE,  "
            ' ROUND with no precision rounds to a whole number: a SIN_QTY of 2.6 is returned as 3
            ' and 2.4 as 2.
            sql &= "   ROUND( SISMEDDETL.SIN_QTY) SIN_QTY , SISMEDDETL.ITN_MRP ,SISMEDDETL.SIC_MARK,  SISMEDDETL.itc_doctype, SISMEDDETL.itc_docno,SISMEDDETL.it_code,SISMEDDETL.itc_slno,MEDDESC.ITC_DESC ,SISMEDDETL.SI_NO "
            sql &= " FROM  SISMEDDETL, MEDDESC, MEDCATEGORY "
            sql &= " WHERE ( MEDDESC.IT_CODE = SISMEDDETL.IT_CODE )  AND ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) AND "
            ' Unlike the header query, a null SIC_MARK on a detail line counts as unmarked.
            sql &= "  nvl(SISMEDDETL.SIC_MARK,'N')='N' "
            sql &= " and SISMEDDETL.SIC_SLNO = ?"
            cmd.Parameters.AddWithValue("?", If(SIC_SLNO, ""))
            sql &= " ORDER BY MEDDESC.ITC_DESC"

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

#End Region

#Region "Pharmacy"
    ''' <summary>
    ''' Returns code, description and alias for outlets whose OUC_STATUS and OUC_OUTLET are both
    ''' 'Y', sorted by description.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal outletCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn
            sql = " Select A.OU_CODE, A.OUC_DESC, "
            sql &= "A.OUC_ALIAS from Outlet A "
            sql &= " where A.OUC_STATUS='Y'  and A.OUC_OUTLET='Y' "
            If outletCode.Trim.Length > 0 Then
                sql &= " AND A.OU_CODE=?"
                ' The emptiness check trims the code, but the code is bound untrimmed, so any
                ' surrounding spaces take part in the comparison.
                cmd.Parameters.AddWithValue("?", outletCode)
            End If
            sql &= "order by  A.OUC_DESC "
            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active medicines with their PHAMEDDETL quantity on hand. Any combination of outlet,
    ''' text search, in-stock-only and exact item code can be applied, and each filter that is set
    ''' narrows the result further.
    ''' </summary>
    Public Function GetMedicineListForOutlet(Optional ByVal PharmCode As String = "", Optional ByVal Searchval As String = "", Optional ByVal InStock As Boolean = False, Optional MedCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn
            sql = "SELECT "
            sql &= " MEDDESC.ITC_DESC,MEDDESC.IT_CODE,MEDDESC.ITC_ALIAS, "
            sql &= " MEDDESC.ITN_LPRATE,MEDDESC.TX_CODE,MEDDESC.ITN_STRIP, "
            sql &= " MEDDESC.ITN_PACK,MEDDESC.ITC_SALTAX,MEDDESC.ITN_MRPACK, "
            sql &= " MEDDESC.ITN_MRP,TAX.TXC_DESC,TAX.TXN_PURPER, "
            sql &= " TAX.TXN_SALPER,MEDCATEGORY.MCC_STOCKABLE,MEDCATEGORY.MCC_BATCHRQD, "
            sql &= " MEDDESC.ITC_BREAKABLE,MEDDESC.ITN_BREAKQTY,MEDDESC.MC_CODE, "
            sql &= " MEDCATEGORY.MCC_ALIAS,PHAMEDDETL.itn_qoh,MEDDESC.cm_code "
            sql &= " FROM MEDDESC,TAX,MEDCATEGORY,PHAMEDDETL  "
            sql &= " WHERE ( TAX.TX_CODE = MEDDESC.TX_CODE ) "
            sql &= " AND ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) "
            sql &= " AND ( phameddetl.it_code = meddesc.it_code) "
            sql &= " AND ( ( MEDDESC.ITC_STATUS = 'Y' ) ) "
            ' PharmCode is compared with PHAMEDDETL.ou_code. When it is blank there is no outlet
            ' filter, and a medicine appears once for each PHAMEDDETL row it has.
            If PharmCode.Trim.Length > 0 Then
                sql &= " AND phameddetl.ou_code = ? "
                cmd.Parameters.AddWithValue("?", PharmCode)
            End If
            ' Searchval is checked without Trim, so a single space still adds the filter and
            ' matches any description, code or alias containing a space. A Searchval of Nothing
            ' throws here.
            If Searchval.Length > 0 Then
                sql &= " AND (MEDDESC.ITC_DESC LIKE '%' || ? || '%' OR MEDDESC.IT_CODE LIKE '%' || ? || '%' OR MEDDESC.ITC_ALIAS LIKE '%' || ? || '%')  "
                ' Each of the three "?" markers is a separate positional slot, so the same value
                ' is bound three times, in the order DESC, IT_CODE, ALIAS.
                cmd.Parameters.AddWithValue("?", Searchval)
                cmd.Parameters.AddWithValue("?", Searchval)
                cmd.Parameters.AddWithValue("?", Searchval)
            End If
            ' The in-stock condition binds no parameter, so it can be added anywhere in the
            ' sequence without disturbing the parameter order.
            If InStock Then
                sql &= " and PHAMEDDETL.itn_qoh > 0"
            End If
            If MedCode.Trim.Length > 0 Then
                sql &= " AND MEDDESC.IT_CODE=?"
                cmd.Parameters.AddWithValue("?", MedCode.Trim)
            End If
            sql &= " ORDER BY MEDDESC.ITC_DESC ASC  "
            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The connection is closed here and disposed again in Finally. On the exception path,
            ' only the Finally disposal runs.
            cnn.Close()
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns unexpired stock batches with a positive quantity, plus the tax and document details
    ''' used for sales. Results can be narrowed by item, outlet, exact batch number or partial batch
    ''' number, with the earliest expiry listed first.
    ''' </summary>
    Public Function GetBatchDetailsForMedicine(Optional ByVal MedCode As String = "", Optional ByVal OuCode As String = "", Optional ByVal BatchCode As String = "", Optional ByVal BatchDesc As String = "") As DataTable
        Dim appset As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            cnn.ConnectionString = appset.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn
            sql = "SELECT "
            sql &= "  PHAMEDSTOCK.ITC_BATCHNO, "
            sql &= " PHAMEDSTOCK.ITD_EXPDATE ITD_EXPDATE,"
            sql &= " PHAMEDSTOCK.ITC_MRPTYPE, "
            sql &= " PHAMEDSTOCK.ITN_MRP, "
            sql &= " PHAMEDSTOCK.ITN_STRIP, "
            sql &= " PHAMEDSTOCK.ITN_PACK, "
            sql &= " PHAMEDSTOCK.TX_CODE, "
            ' A missing sales tax percentage is returned as 0.0 rather than null, so callers can
            ' compute tax without a null check.
            sql &= " NVL(TAX.TXN_SALPER,0.0) AS TXN_SALPER,  "
            sql &= " PHAMEDSTOCK.ITC_DOCNO,"
            sql &= " PHAMEDSTOCK.ITD_DOCDT,"
            sql &= " PHAMEDSTOCK.ITC_DOCTYPE,  "
            sql &= " PHAMEDSTOCK.ITC_SLNO,  "
            sql &= " PHAMEDSTOCK.ITN_PRATE,"
            sql &= " PHAMEDSTOCK.ITN_ORIGINALMRP,"
            sql &= " PHAMEDSTOCK.ITC_PURTYPE,  "
            sql &= " PHAMEDSTOCK.SU_CODE,"
            sql &= " PHAMEDSTOCK.IT_CODE,  "
            sql &= " MEDDESC.ITC_DESC,  " '-- Though we do not need the Medicine Desc from here
            sql &= " PHAMEDSTOCK.OU_CODE,"
            sql &= " PHAMEDSTOCK.ITN_LOOSE,  "
            ' The qty column merges ITN_QTY with ITN_LOOSE. If LOOSE is null or 0, qty is
            ' ITN_QTY unchanged. If ITN_QTY is whole, LOOSE is appended as decimal digits: QTY
            ' 5 and LOOSE 3 give 5.3, and LOOSE 12 gives 5.12. If ITN_QTY has a fraction, LOOSE
            ' is added as digits after the point: QTY 2.5 and LOOSE 3 give 2.5 + 0.3 = 2.8.
            sql &= " PHAMEDSTOCK.ITN_QTY,"
            '-- Added not to show quantity with decimal points
            sql &= " decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0,nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE))) qty, "
            ' PRIORITY is a constant 0 column on every row; the query itself never sets any other
            ' value.
            sql &= " 0 PRIORITY,"
            sql &= " PHAMEDSTOCK.pdn_barcode  "
            sql &= " FROM PHAMEDSTOCK, "
            sql &= " TAX,MEDDESC  "
            sql &= " WHERE ( PHAMEDSTOCK.TX_CODE = TAX.TX_CODE ) "
            ' The (+) marks MEDDESC as the optional side of an Oracle outer join. However, the
            ' ITC_STATUS = 'Y' condition on the next line still requires a MEDDESC row, so a stock
            ' row with no matching medicine is left out.
            sql &= "  AND MEDDESC.it_code(+) = PHAMEDSTOCK.IT_CODE"
            sql &= "  AND ( ( MEDDESC.ITC_STATUS = 'Y' ) )"
            If MedCode.Trim.Length > 0 Then
                sql &= "   AND phamedstock.it_code = ?"
                cmd.Parameters.AddWithValue("?", MedCode.Trim)
            End If
            ''-- Modify for not to add the expired medicine batches
            sql &= " AND phamedstock.itd_expdate >=sysdate "

            If OuCode.Trim.Length > 0 Then
                sql &= " AND phamedstock.ou_code = ?"
                cmd.Parameters.AddWithValue("?", OuCode.Trim)
            End If
            If BatchCode.Trim.Length > 0 Then
                ' Both sides are upper-cased, so "ab12" finds batch AB12. The match is exact,
                ' unlike BatchDesc below, which matches any batch number containing the text. Both
                ' filters can be applied together.
                sql &= " AND UPPER(PHAMEDSTOCK.ITC_BATCHNO) = ?"
                cmd.Parameters.AddWithValue("?", BatchCode.Trim.ToUpper)
            End If
            If BatchDesc.Trim.Length > 0 Then
                sql &= " AND UPPER(PHAMEDSTOCK.ITC_BATCHNO) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", BatchDesc.Trim.ToUpper)
            End If
            ' A batch is kept if either whole quantity or loose quantity is positive. For example,
            ' ITN_QTY 0 with ITN_LOOSE 4 passes, while both null or both 0 is dropped.
            sql &= "AND ( ( PHAMEDSTOCK.ITN_QTY > 0 ) or phamedstock.itn_loose > 0 )  "
            ' Earliest expiry comes first, and the batch number breaks ties between batches that
            ' expire on the same date.
            sql &= " ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC,  "
            sql &= "  PHAMEDSTOCK.ITC_BATCHNO ASC  "
            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The connection is closed before returning. Finally still disposes the command and
            ' connection on every path.
            cnn.Close()
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

#End Region


End Class
