' Each method here runs one query against an Oracle database over OleDb and returns either a
' single value as a string or a DataTable filled with DataTable.Load. Every call builds its own
' AppSettings, connection and command, and disposes the command and connection in Finally, so the
' methods share no state and can be called in any order. Arguments are bound to positional "?"
' placeholders, but the stock queries write today's date into the SQL text as a dd/MM/yyyy
' literal. On any exception the details are logged through AppSettings.SaveTextToFile and the
' caller gets Nothing, so callers must check for Nothing as well as for an empty table.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Calls the database function gen_opadvance_no for HoCode through DUAL and returns its single
    ''' value as a string. A DBNull result becomes an empty string, and a failure becomes Nothing.
    ''' </summary>
    Public Function GetAdvNo(ByVal HoCode As String) As String
        Dim ObjAppSetting As New AppSettings
        Dim DrOle As OleDbDataReader
        Dim CmdOlecm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String = ""
        Dim AdvNo As String
        AdvNo = ""
        Try
            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString
            ConnOle.Open()
            CmdOlecm.Connection = ConnOle
            ' DUAL returns exactly one row, so ExecuteScalar gets the function's value directly.
            strsql = "Select gen_opadvance_no(?) from dual"
            CmdOlecm.CommandText = strsql
            ' OleDb matches placeholders by position, not by name, so "?" is only a label. If()
            ' replaces a Nothing argument with an empty string, and Oracle stores an empty string
            ' as NULL.
            CmdOlecm.Parameters.AddWithValue("?", If(HoCode, ""))
            Dim AdvNoResult As Object = CmdOlecm.ExecuteScalar()
            If Not IsDBNull(AdvNoResult) Then
                ' Option Strict is off, so the Object result is converted to String here. The
                ' IsDBNull check above keeps DBNull from reaching this conversion.
                AdvNo = AdvNoResult
            Else
                AdvNo = ""
            End If
            Return AdvNo
        Catch ex As Exception
            ' The log text combines the declaring type, the method name, the exception message and
            ' the current request's RawUrl. Because it reads HttpContext.Current.Request, this
            ' line expects to run inside an ASP.NET request.
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOlecm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as GetAdvNo but calls the database function FIND_OPADVANCE. It returns ""
    ''' for DBNull and Nothing on failure.
    ''' </summary>
    Public Function GetAdvSlNo(ByVal HoCode As String) As String
        Dim ObjAppSetting As New AppSettings
        Dim DrOle As OleDbDataReader
        Dim CmdOlecm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String = ""
        Dim AdvNo As String
        AdvNo = ""
        Try
            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString
            ConnOle.Open()
            CmdOlecm.Connection = ConnOle
            strsql = "Select FIND_OPADVANCE(?) from dual"
            CmdOlecm.CommandText = strsql
            CmdOlecm.Parameters.AddWithValue("?", If(HoCode, ""))
            Dim AdvSlnoResult As Object = CmdOlecm.ExecuteScalar()
            If Not IsDBNull(AdvSlnoResult) Then
                AdvNo = AdvSlnoResult
            Else
                AdvNo = ""
            End If
            Return AdvNo
        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOlecm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns CA_CODE and CAC_DESC for rows whose status is 'Y' and whose description contains
    ''' Searchval, sorted by description.
    ''' </summary>
    Function GetCreditAuthority(Optional Searchval As String = "") As DataTable
        Dim Dt As New DataTable
        Dim Ob As New AppSettings
        Dim ConnOle As New OleDbConnection
        Dim CmdOleCm As New OleDbCommand
        Dim DrOle As OleDbDataReader
        Dim strSql As String = ""
        Try
            ConnOle.ConnectionString = Ob.GetConnectionString()
            ConnOle.Open()
            CmdOleCm.Connection = ConnOle

            strSql = "SELECT  CA_CODE,"
            strSql += "  CAC_DESC  "
            strSql += "  FROM   CREDITAUTHAUTHORITY  "
            ' The search text is bound, not spliced into the SQL, and wrapped in % on both sides.
            ' For example, Searchval "card" gives '%card%'. An empty Searchval gives '%' || NULL
            ' || '%', which Oracle reduces to '%%', so every active row is returned.
            strSql += " WHERE (CAC_STATUS = 'Y') AND (CAC_DESC LIKE '%' || ? || '%')"
            strSql += "  ORDER BY  CAC_DESC ASC "

            CmdOleCm.CommandText = strSql
            CmdOleCm.Parameters.AddWithValue("?", If(Searchval, ""))
            ' The Using block closes the reader before Finally disposes the connection. Load
            ' consumes every row, and an empty result still gives a table that has the columns.
            Using drle As OleDbDataReader = CmdOleCm.ExecuteReader
                Dt.Load(drle)
            End Using
            Return Dt
        Catch ex As Exception
            Ob.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOleCm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stock row for one exact batch entry, identified by item, organisation unit,
    ''' document number, serial number, document type and batch number. The row must still be
    ''' sellable: its expiry date, moved earlier by the grace days, must be today or later, and it
    ''' must have whole or loose quantity left.
    ''' </summary>
    Public Function GetStockMedicineByBatch(ByVal oucode As String, ByVal itemcode As String, ByVal docno As String, ByVal itcslno As String, ByVal doctype As String, ByVal batchno As String) As DataTable
        Dim ObjAppSetting As New AppSettings
        Dim DrOle As OleDbDataReader
        Dim CmdOlecm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String = ""
        Dim objData As New Data.DataTable
        Try

            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString
            ConnOle.Open()
            CmdOlecm.Connection = ConnOle
            strsql = "  SELECT PHAMEDSTOCK.ITC_BATCHNO,    "
            strsql += "         PHAMEDSTOCK.ITC_DOCNO,    "
            strsql += "         PHAMEDSTOCK.ITD_DOCDT,    "
            strsql += "         PHAMEDSTOCK.ITC_DOCTYPE,     "
            strsql += "         PHAMEDSTOCK.ITC_SLNO,    "
            strsql += "         PHAMEDSTOCK.IT_CODE,    "
            strsql += "         PHAMEDSTOCK.OU_CODE,    "
            ' ITN_LOOSE defaults to '0' when null, so callers always see a value in this column.
            strsql += "         nvl(PHAMEDSTOCK.ITN_LOOSE,'0')ITN_LOOSE, "
            ' The computed qty column combines whole and loose units. With no loose units it is
            ' ITN_QTY as stored. If ITN_QTY is a whole number, loose units are joined on as text:
            ' QTY 5 with LOOSE 3 gives 5.3, and LOOSE 12 gives 5.12, not 6.2. If ITN_QTY already
            ' has a fraction, the loose units are added as a decimal: QTY 2.5 with LOOSE 3 gives
            ' 2.5 + 0.3 = 2.8.
            strsql += "            decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0,nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE))) qty, "
            strsql += "         nvl(PHAMEDSTOCK.ITN_QTY,'0')ITN_QTY "
            ' PHAPARAM is used here only for Phn_Salesexpirygraceday. It is limited to the same
            ' oucode as the stock rows, which is why oucode is bound twice below.
            strsql += "    FROM PHAMEDSTOCK,PHAPARAM    "
            strsql += "   WHERE  phamedstock.it_code =? and "
            strsql += "          phamedstock.ou_code=? and "
            strsql += "          PHAPARAM.ou_code=? and "
            strsql += "          phamedstock.ITC_DOCNO =? and "
            strsql += "          phamedstock.itc_slno =? and "
            strsql += "          phamedstock.itc_doctype =? and "
            strsql += "          phamedstock.ITC_BATCHNO =? and "
            ' The grace period shortens shelf life. For example, a batch expiring on the 20th with
            ' a 3-day grace period can only be sold while today is the 17th or earlier. The date
            ' is written in dd/MM/yyyy with the invariant culture so that it matches the format
            ' mask given to TO_DATE.
            strsql += "            phamedstock.itd_expdate-Nvl(Phn_Salesexpirygraceday,0) >=TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') and "
            strsql += "         ( ( PHAMEDSTOCK.ITN_QTY > 0 ) or phamedstock.itn_loose > 0 )  "
            CmdOlecm.CommandText = strsql
            ' These seven values must be added in the same order as the placeholders in the WHERE
            ' clause: item, oucode (stock), oucode (parameter table), document number, serial
            ' number, document type, batch.
            CmdOlecm.Parameters.AddWithValue("?", If(itemcode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(oucode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(oucode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(docno, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(itcslno, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(doctype, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(batchno, ""))
            Using drle As OleDbDataReader = CmdOlecm.ExecuteReader
                objData.Load(drle)
            End Using
            ConnOle.Close()
            Return objData

        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOlecm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts, as a string, the stock rows for the same batch key that still have quantity but
    ''' whose expiry date is today or earlier. "0" means that no such row exists.
    ''' </summary>
    Public Function CheckExpiredMedicineByBatch(ByVal oucode As String, ByVal itemcode As String, ByVal docno As String, ByVal itcslno As String, ByVal doctype As String, ByVal batchno As String) As String
        Dim ObjAppSetting As New AppSettings
        Dim DrOle As OleDbDataReader
        Dim CmdOlecm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String = ""
        Try

            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString
            ConnOle.Open()
            CmdOlecm.Connection = ConnOle
            strsql = "  SELECT  count(*) "
            strsql += "    FROM PHAMEDSTOCK    "
            strsql += "   WHERE  phamedstock.it_code =? and "
            strsql += "          phamedstock.ou_code=? and "
            strsql += "          phamedstock.ITC_DOCNO =? and "
            strsql += "          phamedstock.itc_slno =? and "
            strsql += "          phamedstock.itc_doctype =? and "
            strsql += "          phamedstock.ITC_BATCHNO =? and "
            ' Unlike GetStockMedicineByBatch, this test ignores the sales grace days. For example,
            ' a batch expiring in 2 days with a 5-day grace period is not returned by
            ' GetStockMedicineByBatch and is not counted here either.
            strsql += "            phamedstock.itd_expdate <= TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') and "
            strsql += "         ( ( PHAMEDSTOCK.ITN_QTY > 0 ) or phamedstock.itn_loose > 0 )  "
            CmdOlecm.CommandText = strsql
            ' This query joins no parameter table, so oucode is bound only once. The six values
            ' follow the placeholder order of the WHERE clause.
            CmdOlecm.Parameters.AddWithValue("?", If(itemcode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(oucode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(docno, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(itcslno, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(doctype, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(batchno, ""))
            Dim CntExpMed As String
            ' count(*) always returns one non-null row, so this branch always sets CntExpMed to
            ' the count.
            If Not IsDBNull(CmdOlecm.ExecuteScalar()) Then
                CntExpMed = CmdOlecm.ExecuteScalar()
            End If
            Return CntExpMed

        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOlecm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up stock batches by barcode within one organisation unit. Each row brings together the
    ''' item description, unit alias, category flags, tax details, the cess from the parameter
    ''' table, and the expiry and document dates formatted as dd/mm/yyyy text.
    ''' </summary>
    Public Function GetItemDetailsByBarCode(ByVal oucode As String, ByVal mhcode As String, ByVal barcode As String) As DataTable
        Dim ObjAppSetting As New AppSettings
        Dim DrOle As OleDbDataReader
        Dim CmdOlecm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String = ""
        Dim objData As New Data.DataTable

        Try
            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString
            ConnOle.Open()
            CmdOlecm.Connection = ConnOle
            strsql = " select PHAMEDSTOCK.ITC_BATCHNO ,PHAMEDSTOCK.PDN_BARCODE,PHAMEDSTOCK.IT_CODE ,MEDDESC.ITC_DESC ,UOM.UNC_ALIAS,To_Char(Phamedstock.Itd_Expdate,'dd/mm/yyyy') Itd_Expdate, "
            strsql += "PHAMEDSTOCK.ITN_MRP,PHAMEDSTOCK.ITN_STRIP ,TO_CHAR( PHAMEDSTOCK.ITD_DOCDT,'dd/mm/yyyy') ITD_DOCDT, PHAMEDSTOCK.SU_CODE ,  "
            strsql += "PHAMEDSTOCK.ITC_MRPTYPE ,PHAMEDSTOCK.ITN_PACK ,  PHAMEDSTOCK.TX_CODE ,   TAX.TXN_SALPER , PHAMEDSTOCK.ITC_DOCNO , "
            strsql += "PHAMEDSTOCK.ITC_DOCTYPE ,PHAMEDSTOCK.ITC_SLNO , PHAMEDSTOCK.ITN_PRATE , PHAMEDSTOCK.ITC_PURTYPE , "
            strsql += " PHAMEDSTOCK.ITN_ORIGINALMRP ,MEDDESC.ITC_BREAKABLE ,MEDDESC.ITN_BREAKQTY , "
            strsql += " MEDCATEGORY.MCC_STOCKABLE ,MEDCATEGORY.MCC_BATCHRQD ,PHAMEDSTOCK.ITN_LOOSE, PHAPARAM.PSN_CESS,NVL(PHAMEDSTOCK.ITN_QTY,0) ITN_QTY,  "
            strsql += " TAX.TXC_DESC "
            strsql += "from  PHAMEDSTOCK,MEDDESC,UOM,MEDCATEGORY,tax,PHAPARAM "
            ' MEDDESC, UOM and MEDCATEGORY are inner joins, so a stock row without matching master
            ' data is left out. TAX is an Oracle (+) outer join, so a row with no tax code is
            ' kept, with null TXN_SALPER and TXC_DESC.
            strsql += "where PHAMEDSTOCK.IT_CODE =  MEDDESC.IT_CODE  and MEDDESC.UN_CODE =UOM.UN_CODE  and MEDCATEGORY.MC_CODE =MEDDESC.MC_CODE  and "
            strsql += "  PHAMEDSTOCK.TX_CODE = TAX.TX_CODE(+) and  PHAMEDSTOCK.PDN_BARCODE is not null  "
            ' The sellable-expiry test with grace days matches GetStockMedicineByBatch. Rows with
            ' a null expiry date are excluded outright. There is no quantity filter, so batches
            ' with nothing left in stock are still returned.
            strsql += " and PHAMEDSTOCK.OU_CODE= ? and PHAMEDSTOCK.PDN_BARCODE= ? and  PHAPARAM.OU_CODE =? and PHAMEDSTOCK.ITD_EXPDATE  is not null and PHAMEDSTOCK.ITD_EXPDATE-Nvl(Phn_Salesexpirygraceday,0) >=TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "

            CmdOlecm.CommandText = strsql
            ' The placeholders are filled in order: the stock oucode, the barcode, then the oucode
            ' for the parameter table.
            CmdOlecm.Parameters.AddWithValue("?", If(oucode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(barcode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(oucode, ""))

            Using drle As OleDbDataReader = CmdOlecm.ExecuteReader
                objData.Load(drle)
            End Using
            ConnOle.Close()
            Return objData

        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOlecm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table holding the pharmacy's licence text for oucode, or no rows if
    ''' there is no pharmacy row.
    ''' </summary>
    Function GetDrugLICNo(ByVal oucode As String) As DataTable
        Dim ObjAppSetting As New AppSettings
        Dim DrOle As OleDbDataReader
        Dim CmdOleCm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strSql As String = ""
        Dim Dt As New DataTable
        Try
            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString()
            ConnOle.Open()
            CmdOleCm.Connection = ConnOle
            ' The four licence parts are joined with empty separators and followed by '  DT:' and
            ' the licence date in DD/MM/YYYY format. Oracle skips NULL parts when concatenating,
            ' so a missing part just shortens the text. The column is named PHD_DLDATE even though
            ' it holds the whole string.
            strSql = " select ( PHC_DLNO1 ||''|| PHC_DLNO2 ||''||  PHC_DLNO3 ||''||  PHC_DLNO4 ||'  DT:'|| '' ||TO_CHAR( PHD_DLDATE,'DD/MM/YYYY')) PHD_DLDATE  from pharmacy where ou_code =?  "
            CmdOleCm.CommandText = strSql
            CmdOleCm.Parameters.AddWithValue("?", If(oucode, ""))
            Using drle As OleDbDataReader = CmdOleCm.ExecuteReader
                Dt.Load(drle)
            End Using

            ConnOle.Close()
            Return Dt
        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOleCm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of gen_ipadmission_no for the current year and mhcode. If an exception
    ''' occurs, nothing is assigned, so the function returns Nothing.
    ''' </summary>
    Public Function FindInPatientNo(ByVal PatientCode As String, ByVal mhcode As String) As String
        Dim ConnVB As New OleDbConnection
        Dim CmdVB As New OleDbCommand
        Dim ObjAppSettings As New AppSettings
        Dim strSql As String = ""
        Try
            ConnVB.ConnectionString = ObjAppSettings.GetConnectionString
            ConnVB.Open()
            CmdVB.Connection = ConnVB
            ' The year comes from the web server's clock and is written into the SQL as a quoted
            ' literal. Only mhcode is bound as a parameter.
            strSql = " select gen_ipadmission_no('" & Date.Now.Year.ToString & "',?) from dual "
            CmdVB.CommandText = strSql
            CmdVB.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Assigning to the function name sets the return value. A DBNull result cannot convert
            ' to String, so it would throw and be handled by the Catch.
            FindInPatientNo = CmdVB.ExecuteScalar
            Return FindInPatientNo
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            CmdVB.Dispose()
            ConnVB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns PSN_CESS from the parameter row for oucode as a string. A null cess value on an
    ''' existing row is returned as "0" because of nvl.
    ''' </summary>
    Public Function GetCessAmount(ByVal oucode As String) As String
        Dim ObjAppSetting As New AppSettings
        Dim DrOLe As OleDbDataReader
        Dim CmdOleCm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String
        Dim Result As String
        Dim objData As New Data.DataTable
        Result = ""
        strsql = ""
        Try

            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString()
            ConnOle.Open()
            CmdOleCm.Connection = ConnOle
            strsql = "  select nvl(PHAPARAM.PSN_CESS,0)PSN_CESS from phaparam where ou_code= ? "
            CmdOleCm.CommandText = strsql
            CmdOleCm.Parameters.AddWithValue("?", If(oucode, ""))
            ' If no parameter row exists, ExecuteScalar returns Nothing rather than DBNull. That
            ' passes this test, so the method returns Nothing.
            If Not IsDBNull(CmdOleCm.ExecuteScalar()) Then
                Result = CmdOleCm.ExecuteScalar()
            Else
                strsql = " select to_char(sysdate,'dd/MM/yyyy') from dual  "
                CmdOleCm.CommandText = strsql
                ' The date query has no placeholders, so the bound oucode is cleared before the
                ' command is reused.
                CmdOleCm.Parameters.Clear()
                Result = CmdOleCm.ExecuteScalar
            End If
            Return Result
        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOleCm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scheme settings for one item under one scheme and mhcode. An empty table means
    ''' the item has no entry in that scheme.
    ''' </summary>
    Public Function GetSchemeStatus(ByVal mhcode As String, ByVal sccode As String, ByVal itcode As String) As DataTable
        Dim ObjAppSetting As New AppSettings
        Dim DrOLE As OleDbDataReader
        Dim CmdOlecm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim strsql As String = ""
        Dim objData As New Data.DataTable
        Try

            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString
            ConnOle.Open()
            CmdOlecm.Connection = ConnOle
            ' nvl fills in defaults so callers do not meet nulls: '0' for discount and co-pay
            ' percentages, 'N' for the two approval flags. SMN_IPDISPER defaults to the number 0,
            ' while the other percentages default to the string '0'.
            strsql = " select nvl(sc_status,'')sc_status , nvl(SC_DISCPER,'0')SC_DISCPER ,nvl(SMN_IPDISPER,0)SMN_IPDISPER, "
            strsql += " nvl(INS_APPROVALREQ,'N')INS_APPROVALREQ,nvl(SMN_COPAYPER,'0')SMN_COPAYPER ,"
            strsql += "nvl(SMN_IPCOPAYPER,'0')SMN_IPCOPAYPER,NVL(SMC_IPAPPOVALREQ,'N') SMC_IPAPPOVALREQ "
            strsql += "from schememedicine where SCC_MHCODE =? "
            strsql += "AND SC_CODE =? and it_code = ? "

            CmdOlecm.CommandText = strsql
            ' The placeholders are filled in the order mhcode, scheme code, then item code.
            CmdOlecm.Parameters.AddWithValue("?", If(mhcode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(sccode, ""))
            CmdOlecm.Parameters.AddWithValue("?", If(itcode, ""))
            Using drle As OleDbDataReader = CmdOlecm.ExecuteReader
                objData.Load(drle)
            End Using
            ConnOle.Close()
            Return objData
        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOlecm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Expands the category-wise co-payment settings for one insurance serial number down to
    ''' individual product descriptions.
    ''' </summary>
    Public Function GetCategoryWiseCopaymentDetails(ByVal insslno As String) As DataTable
        Dim objData As New Data.DataTable
        Dim CmdOleCm As New OleDbCommand
        Dim ConnOle As New OleDbConnection
        Dim DrOle As OleDbDataReader
        Dim ObjAppSetting As New AppSettings
        Dim strSql As String = ""
        Try
            ConnOle.ConnectionString = ObjAppSetting.GetConnectionString()
            ConnOle.Open()
            CmdOleCm.Connection = ConnOle
            strSql = "  select "
            strSql += " INS_SLNO , "
            strSql += " INS_CATEGWISECOPAY.PC_CODE , "
            strSql += " PRODESCRIPTION.PD_CODE , "
            strSql += " INS_OPCOPAYPER , "
            strSql += " INS_IPCOPAYPER  "
            strSql += "from "
            ' The joins run from category to group (PC_CODE) and from group to description
            ' (PG_CODE). Each description under a configured category gets one row carrying that
            ' category's OP and IP percentages. For example, a category with 2 groups of 3
            ' descriptions each yields 6 rows with the same percentages.
            strSql += "INS_CATEGWISECOPAY  ,PROGROUP, PRODESCRIPTION "
            strSql += "where  "
            strSql += "INS_CATEGWISECOPAY.PC_CODE = PROGROUP.PC_CODE AND "
            strSql += "PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE AND "
            strSql += "INS_SLNO = ? "
            ' Rows are sorted by PD_CODE, so all rows for one description are next to each other.
            strSql += "ORDER BY PRODESCRIPTION.PD_CODE  "
            CmdOleCm.CommandText = strSql
            CmdOleCm.Parameters.AddWithValue("?", If(insslno, ""))
            Using drle As OleDbDataReader = CmdOleCm.ExecuteReader
                objData.Load(drle)
            End Using
            Return objData
        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdOleCm.Dispose()
            ConnOle.Dispose()
        End Try
    End Function

End Class
