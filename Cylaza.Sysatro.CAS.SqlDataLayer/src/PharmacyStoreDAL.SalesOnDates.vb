' Reads medicine sales totals, positive stock totals, active medicine categories and single stock
' quantities from an Oracle-style database through OLE DB, returning a DataTable or a Decimal.
' Every method except GetSalesCategory borrows the class's shared _sqlCon, _OleDbCommand and
' _appSetting. Each of those methods sets the connection string, opens the connection, clears and
' refills the positional parameters, runs the query, and disposes both shared objects in Finally.
' Because the command and connection are shared, two of these calls must not run at the same time
' on one instance. On any exception a method logs through SaveTextToFile and returns Nothing or 0
' instead of throwing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Utilities
Imports System.Web
Imports System.Reflection
Imports System.Data.SqlClient

Partial Public Class PharmacyStoreDAL

#Region " Declarations "

    ' Database Connections

    ' Database Commands
#End Region

#Region " Methods "

#Region " Get Methods "

    ''' <summary>
    ''' Gets Sales Medicine between two dates
    ''' </summary>
    Public Function GetSalesMedicineOnDates(ByVal frmDate As Date, ByVal toDate As Date, ByVal medCode As String) As DataTable

        Dim sSql As String = ""

        Dim mydtTable As New DataTable
        ' dbSvr is used only to format the two dates, and its output goes straight into to_date
        ' with the 'dd/MM/yyyy' mask, so GetDateString must yield day, month and year separated by
        ' '/'.
        Dim dbSvr As ClassDbFunctions = New ClassDbFunctions

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            sSql = " SELECT SISMEDDETL.IT_CODE ,  "
            sSql = sSql & "          MEDDESC.ITC_DESC ,       "
            ' NVL around the SUM turns a group whose quantities are all null into 0 rather than
            ' null.
            sSql = sSql & "          NVL(sum(sin_qty),0) sin_qty      "
            sSql = sSql & " FROM SISMEDDETL ,  MEDDESC     "
            sSql = sSql & " WHERE SISMEDDETL.IT_CODE = MEDDESC.IT_CODE and  "
            ' A null cancel flag counts as not cancelled, so only rows whose flag holds some value
            ' other than 'N' are dropped.
            sSql = sSql & "    NVL(sismeddetl.SIC_CANCEL,'N') = 'N' and     "
            ' BETWEEN is inclusive at both ends, and the bounds are the first and last second of
            ' the days, so frmDate and toDate each count in full; passing the same day for both
            ' covers that day from 00:00:00 to 23:59:59.
            sSql = sSql & "       SISMEDDETL.SID_DATE between  to_date('" & dbSvr.GetDateString(frmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss' )  and    "
            sSql = sSql & "       to_date('" & dbSvr.GetDateString(toDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss' ) and   "
            ' This is the only placeholder. OLE DB binds '?' by position, so the name given to
            ' AddWithValue plays no part in matching.
            sSql = sSql & "       MEDDESC.MC_CODE = ? "
            sSql = sSql & " GROUP BY SISMEDDETL.IT_CODE ,   "
            sSql = sSql & "         MEDDESC.ITC_DESC  ORDER BY MEDDESC.ITC_DESC   ASC   "

            _OleDbCommand.CommandText = sSql
            ' Clear is needed because the command object is shared: parameters left from an
            ' earlier call would stay ahead of this one and be bound to the placeholder instead.
            _OleDbCommand.Parameters.Clear()
            ' A Nothing code is replaced by an empty string, so the parameter always carries a
            ' string value.
            _OleDbCommand.Parameters.AddWithValue("?", If(medCode, ""))

            Using odr As OleDbDataReader = _OleDbCommand.ExecuteReader
                ' Load copies every row into the table and takes the column names from the SELECT
                ' aliases, so callers see IT_CODE, ITC_DESC and sin_qty.
                mydtTable.Load(odr)
            End Using

            Return mydtTable

        Catch exp As Exception
            ' The logged text joins the declaring type, method name, exception message and the
            ' current request's raw URL, and the exception object is passed along with it.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' Nothing signals a failure, while an empty DataTable means the query ran and matched
            ' no rows, so callers must check for Nothing before using the table.
            Return Nothing
        Finally

            ' Both shared objects are disposed on success and failure alike, which is why every
            ' call sets the connection string, opens the connection and reassigns it to the
            ' command first.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Gets Phramacy Sales Medicine between two dates
    ''' </summary>
    Public Function GetSalesPharmacyMedicineOnDates(ByVal frmDate As Date, ByVal toDate As Date, ByVal medCode As String) As DataTable

        Dim sSql As String = ""

        Dim mydtTable As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            sSql = "   SELECT PBILLDETL.IT_CODE, "
            sSql = sSql & "         MEDDESC.ITC_DESC, "
            ' Net sold quantity is the bill quantity minus the returned quantity, with a null
            ' return read as 0. A line billed 10 with 3 returned adds 7, and a line with no return
            ' recorded adds 10. The alias sin_qty matches GetSalesMedicineOnDates, so both tables
            ' share column names.
            sSql = sSql & "         NVL(SUM (bdn_qty - NVL (bdn_retqty, 0)),0) sin_qty "
            sSql = sSql & "    FROM PBILLDETL, MEDDESC "
            sSql = sSql & "   WHERE (MEDDESC.IT_CODE = PBILLDETL.IT_CODE) "
            ' The "/" in this format string is replaced by the date separator of the culture passed in.
            ' It must come out as "/" to match the 'dd/MM/yyyy' mask in to_date.
            sSql = sSql & "         AND ( PBILLDETL.BMD_DATE >= to_date('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
            ' Only the date part is written, so any time of day in toDate is dropped and the upper
            ' bound is always 23:59:59 of that day; with >= and <= both ends are inclusive.
            sSql = sSql & "              AND PBILLDETL.BMD_DATE <= to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            ' Unlike the SISMEDDETL query, this flag is not wrapped in NVL, so bill lines with a
            ' null cancel flag are left out here.
            sSql = sSql & "              AND (PBILLDETL.BDC_CANCEL = 'N')) "
            sSql = sSql & "         AND MEDDESC.MC_CODE = ? "
            sSql = sSql & "GROUP BY PBILLDETL.IT_CODE, MEDDESC.ITC_DESC "
            sSql = sSql & "ORDER BY MEDDESC.ITC_DESC ASC "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(medCode, ""))


            Using odr As OleDbDataReader = _OleDbCommand.ExecuteReader
                mydtTable.Load(odr)
            End Using

            Return mydtTable

        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Get Store Sales Category
    ''' </summary>
    Public Function GetStoreIssueSales(ByVal medCode As String) As DataTable

        Dim sSql As String = ""

        Dim mydtTable As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' Totals stock per item of one category from PSTMEDSTOCK, with no date range. The
            ' column order here is ITC_DESC, IT_CODE, qty, unlike the two sales queries.
            sSql = "  SELECT MEDDESC.ITC_DESC, "
            sSql = sSql & "    pstmedstock.it_code,    "
            sSql = sSql & "        NVL(sum(pstmedstock.itn_qty),0) qty"
            sSql = sSql & "    FROM PSTMEDSTOCK,    "
            sSql = sSql & "         MEDDESC   "
            sSql = sSql & "   WHERE ( MEDDESC.IT_CODE = PSTMEDSTOCK.IT_CODE ) and   "
            sSql = sSql & "         (  meddesc.mc_code = ?  )   AND "
            ' Only rows with a quantity above zero are summed, so zero, negative and null rows
            ' neither add to nor reduce a total. An item with no positive rows does not appear at
            ' all.
            sSql = sSql & "            pstmedstock.itn_qty > 0 "
            ' There is no ORDER BY, so this query does not fix the row order of the returned
            ' table.
            sSql = sSql & "GROUP BY MEDDESC.ITC_DESC,pstmedstock.it_code  "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(medCode, ""))

            Using odr As OleDbDataReader = _OleDbCommand.ExecuteReader
                mydtTable.Load(odr)
            End Using

            Return mydtTable

        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Get Pharmacy Store Sales Category
    ''' </summary>
    Public Function GetPharmacyStoreSales(ByVal medCode As String) As DataTable

        Dim sSql As String = ""

        Dim mydtTable As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' Same shape and column order as GetStoreIssueSales, but it reads PHAMEDSTOCK instead
            ' of PSTMEDSTOCK.
            sSql = "   SELECT MEDDESC.ITC_DESC, "
            sSql = sSql & "    phamedstock.it_code,    "
            sSql = sSql & "         NVL(sum(phamedstock.itn_qty),0) qty "
            sSql = sSql & "    FROM PHAMEDSTOCK,    "
            sSql = sSql & "         MEDDESC   "
            sSql = sSql & "   WHERE ( MEDDESC.IT_CODE = PHAMEDSTOCK.IT_CODE ) and   "
            sSql = sSql & "         (  meddesc.mc_code = ?  )   AND "
            sSql = sSql & "            PHAmedstock.itn_qty > 0 "
            sSql = sSql & "GROUP BY MEDDESC.ITC_DESC, "
            sSql = sSql & "            PHAmedstock.it_code  "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(medCode, ""))

            Using odr As OleDbDataReader = _OleDbCommand.ExecuteReader
                mydtTable.Load(odr)
            End Using

            Return mydtTable

        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Get Sales Category
    ''' </summary>
    Public Function GetSalesCategory(Optional ByVal sfilter As String = "") As DataTable
        ' Everything here is local: a new AppSettings, connection and command. This method
        ' therefore neither uses nor disposes the shared fields, and the local _OleDbCommand hides
        ' the field of the same name.
        Dim _AppSettings As AppSettings = New AppSettings
        Dim _OleDbConnection As New Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim myDataTable As New DataTable

        Try

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection

            sql = "   SELECT MCC_DESC, "
            sql = sql & "         MC_CODE, "
            sql = sql & "         MCC_STOCKABLE, "
            sql = sql & "         MCC_BATCHRQD "
            sql = sql & "    FROM MEDCATEGORY "
            ' Only categories with status 'Y' are listed.
            sql = sql & "   WHERE (MCC_STATUS = 'Y') AND "
            ' The wrap after the sort keeps the first 50 categories by description.
            ' An empty filter gives '%%', which matches every non-null description.
            sql = sql & "   MCC_DESC LIKE '%' || ? || '%'  "
            sql = sql & "ORDER BY MCC_DESC ASC "
            sql = "SELECT * FROM (" & sql & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = sql
            ' No Parameters.Clear is needed, because this command is created fresh on each call
            ' and gets only this one parameter.
            _OleDbCommand.Parameters.AddWithValue("?", If(sfilter, ""))

            Using odr As OleDbDataReader = _OleDbCommand.ExecuteReader
                myDataTable.Load(odr)
            End Using

            Return myDataTable

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region " Save Methods "
    ''' <summary>
    ''' Returns ITN_QTY for the PSTMEDSTOCK row that matches the store, item, document number,
    ''' serial, document type and batch. The six values are bound in the same order as the six
    ''' placeholders, and reordering either side would compare columns with the wrong values.
    ''' </summary>
    Function GetitnqtyInpststockDamageEntry(ByVal stcode As String, ByVal itcode As String, ByVal docno As String, ByVal itcslno As String, ByVal doctype As String, ByVal batchno As String) As Decimal
        Dim sSql As String = ""

        Dim ItnQty As Decimal = 0

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon


            sSql = " SELECT ITN_QTY FROM PSTMEDSTOCK WHERE ST_CODE =? AND IT_CODE =?  "
            sSql = sSql & "AND ITC_DOCNO =? AND ITC_SLNO =? AND ITC_DOCTYPE =? AND ITC_BATCHNO =?  "
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(itcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(docno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(itcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(doctype, ""))
            ' The batch number is trimmed rather than defaulted with If. VB's Trim returns an
            ' empty string for Nothing, so a missing batch is also sent as an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", Trim(batchno))
            ' ExecuteScalar reads only the first column of the first row. With no match it returns
            ' Nothing, which converts to 0. A null ITN_QTY comes back as DBNull, whose conversion
            ' to Decimal throws, so that case also ends with 0 but goes through the Catch and is
            ' logged.
            ItnQty = _OleDbCommand.ExecuteScalar
            Return ItnQty


        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' 0 is returned on any failure, so callers cannot tell an error from a real zero
            ' quantity.
            Return 0
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Totals PHAMEDSTOCK quantity for one outlet code and item, joined on the item code to
    ''' PSTMEDDETL rows of the given store.
    ''' </summary>
    Function GetitnqtyInpststockStockReturn(ByVal stcode As String, ByVal itcode As String, ByVal OU_CODE As String) As Decimal
        Dim sSql As String = ""

        Dim ItnQty As Decimal = 0

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            sSql += "SELECT SUM (PHAMEDSTOCK.ITN_QTY) ITN_QTY "
            sSql += "FROM PHAMEDSTOCK, "
            sSql += "  PSTMEDDETL "
            sSql += "WHERE PHAMEDSTOCK.OU_CODE = ? "
            sSql += "AND PSTMEDDETL.ST_CODE    = ? "
            sSql += "AND PSTMEDDETL.IT_CODE    =? "
            sSql += "AND PHAMEDSTOCK.IT_CODE   =PSTMEDDETL.IT_CODE"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            ' Parameters go in placeholder order: OU_CODE first, then store, then item, even
            ' though the method signature lists the store and item first.
            _OleDbCommand.Parameters.AddWithValue("?", If(OU_CODE, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(itcode, ""))
            ' SUM over no rows gives a SQL null, which fails the Decimal conversion and is handled
            ' by the Catch, returning 0 after logging.
            ItnQty = _OleDbCommand.ExecuteScalar
            Return ItnQty


        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return 0
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
#End Region

#End Region

End Class
