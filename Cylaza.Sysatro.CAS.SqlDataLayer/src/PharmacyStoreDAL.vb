' Reads pharmacy store data from an Oracle database over OleDb: active hospitals, stores, pending
' purchase lines, expiring stock and store requests, plus the server date and serial numbers. Most
' methods share one connection and one command held in fields. Each of those sets the connection
' string from AppSettings, opens the connection, clears parameters, builds SQL text with
' positional ? placeholders, loads a DataTable through a reader and disposes both objects in
' Finally. GetDate and GetSISlNo build their own local connection and command instead. Any failure
' is logged through AppSettings.SaveTextToFile, and the method then returns Nothing instead of
' throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.Components
Imports System.Web


''' <summary>
''' This class handles the Data Access functionalities for Pharmacy Stock
''' </summary>
''' <remarks></remarks>
Partial Public Class PharmacyStoreDAL
    'Database Connection Globals
    Private _appSetting As New AppSettings()
    ''' <summary>
    ''' Shared by the methods that do not declare their own connection. Each one sets its connection
    ''' string, opens it and disposes it in Finally, so calls on one instance must not overlap.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    Private _oleDbTrans As OleDbTransaction
    ''' <summary>
    ''' Shared command whose Parameters collection carries over between calls, which is why methods
    ''' clear it before binding and again in Finally. OleDb binds ? placeholders by position, so
    ''' values must be added in the order their ? marks appear in the final SQL text.
    ''' </summary>
    Private _OleDbCommand As New OleDbCommand
    Private _genFun As New ClassDbFunctions
    Public Function GetHospital(ByVal HoCode As String) As DataTable
        Dim strsql As String = ""
        Dim dtHospital As New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Status is wrapped in nvl so a hospital with no status counts as inactive and is left
            ' out. Rows come back sorted by description.
            strsql = " select MH_CODE ,MHC_DESC   from MULTIHOSPITAL where nvl(MHC_STATUS,'N')='Y'  order by MHC_DESC"

            _OleDbCommand.CommandText = strsql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtHospital.Load(dr)
            End Using
            Return dtHospital

        Catch ex As Exception
            ' The log entry records class, method, message and HttpContext.Current.Request.RawUrl,
            ' so logging assumes a web request is in progress. The caller sees only a Nothing
            ' result.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 50 active stores joined from PSTPARAM and STORE, sorted by store description.
    ''' Optional filters limit them to one hospital, to the outlets assigned to the session user, or
    ''' to a single store code.
    ''' </summary>
    Public Function GetStore(ByVal HoCode As String, Optional ByVal StCode As String = "", Optional ByVal word As String = "", Optional ByVal AssignedOutletsOnly As String = "") As DataTable
        Dim strsql As String = ""
        Dim dtHospital As New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            strsql = " SELECT  PSTPARAM.ST_CODE , PSTPARAM.PSC_DESC  FROM PSTPARAM, STORE "
            ' ASSIGN_OUTLET is added to the FROM list here, and its join and user filter are added
            ' further down under the same flag. The two blocks must stay paired, or the extra
            ' table is left unjoined.
            If AssignedOutletsOnly = "Y" Then
                strsql &= " ,ASSIGN_OUTLET  "
            End If
            strsql &= "WHERE  PSTPARAM.ST_CODE = STORE.ST_CODE "
            ' An empty or "0" hospital code means no hospital filter, so HoCode "0" lists active
            ' stores of every hospital.
            If HoCode <> "" And HoCode <> "0" Then
                strsql = strsql & "AND PSC_MHCODE= ? "
                _OleDbCommand.Parameters.AddWithValue("?", HoCode)
            End If
            strsql &= " AND NVL(STORE.STC_STATUS,'N') ='Y' "
            If AssignedOutletsOnly = "Y" Then
                strsql = strsql & " and ASSIGN_OUTLET.US_CODE= ? "
                ' The bound user code is read from the session key UserCode, so this filter needs
                ' an active session.
                _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                strsql &= " AND  PSTPARAM.ST_CODE= ASSIGN_OUTLET.OUC_STCODE  "
            End If
            If StCode.Trim().Trim().Length > 0 Then
                strsql = strsql & " AND  PSTPARAM.ST_CODE= ?   "
                _OleDbCommand.Parameters.AddWithValue("?", StCode.Trim())
            End If
            If word.Trim.Length > 0 Then
                strsql = strsql & " AND " & word & " "
            End If


            ' Ordering by column 2 (PSC_DESC) happens inside the subquery and ROWNUM is applied
            ' outside it. The 50 rows kept are therefore the first 50 by description, not 50
            ' arbitrary rows sorted afterwards.
            strsql &= "ORDER BY 2 ASC "
            strsql = "SELECT * FROM (" & strsql & ") WHERE ROWNUM <= 50"
            _OleDbCommand.CommandText = strsql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtHospital.Load(dr)
            End Using
            Return dtHospital

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets all the pending items
    ''' </summary>
    ''' <returns>Detail of pending stock</returns>
    ''' <remarks></remarks>
    Public Function GetPendingStock(ByVal HoCode As String) As DataTable
        Dim strsql As String = ""
        Dim dtSur As New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' Selects PHAMDRTPUR lines that have no PUC_SLNO yet for one hospital, joined to
            ' MEDDESC for the item description.
            strsql = " SELECT PHAMDRTPUR.PTD_DATE,    "
            strsql &= "         MEDDESC.ITC_DESC,    "
            strsql &= "         PHAMDRTPUR.IT_CODE,    "
            strsql &= "         PHAMDRTPUR.ITC_BATCHNO,    "
            strsql &= "         PHAMDRTPUR.ITD_EXPDATE,    "
            strsql &= "         PHAMDRTPUR.ITN_QTY,    "
            strsql &= "         PHAMDRTPUR.ITC_MRPTYPE,    "
            strsql &= "         PHAMDRTPUR.ITN_MRP,    "
            strsql &= "         PHAMDRTPUR.PT_SLNO,    "
            strsql &= "         PHAMDRTPUR.ITN_STRIP,    "
            strsql &= "         PHAMDRTPUR.OU_CODE,    "
            strsql &= "         PHAMDRTPUR.ITN_PACK,    "
            strsql &= "         PHAMDRTPUR.TX_CODE,    "
            strsql &= "         PHAMDRTPUR.US_CODE,    "
            strsql &= "         PHAMDRTPUR.PUC_SLNO,    "
            strsql &= "         PHAMDRTPUR.PDC_TYPE,    "
            strsql &= "         PHAMDRTPUR.ITC_SLNO,    "
            strsql &= "         PHAMDRTPUR.PUD_DATE , PHAMDRTPUR.phc_mhcode  "
            strsql &= "    FROM PHAMDRTPUR,    "
            strsql &= "         MEDDESC    "
            strsql &= "   WHERE ( PHAMDRTPUR.IT_CODE = MEDDESC.IT_CODE ) and   "
            strsql &= "         ( ( PHAMDRTPUR.PUC_SLNO is Null )  "
            strsql &= "          and PHAMDRTPUR.phc_mhcode=?)     "
            ' A Nothing hospital code is bound as an empty string rather than as a null reference.
            _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))

            _OleDbCommand.CommandText = strsql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtSur.Load(dr)
            End Using
            Return dtSur

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Get The List Of Items Based on User Supplied Filters
    ''' </summary>
    ''' <param name="days">Days For Expiry Filter</param>
    ''' <returns>Datatable of Search Results</returns>
    ''' <remarks></remarks>
    Public Function GetExpiryItem(ByVal days As String, ByVal type As String, ByVal HoCode As String, ByVal stcode As String, Optional ByVal _ExpDate As Date = Nothing) As DataTable
        Dim strSql As String = ""
        Dim dtExpItems As New DataTable
        Dim _genFun As New ClassDbFunctions
        Dim CurrentDate As Date
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' The cutoff is days added to _ExpDate when one is given. The default Date (Ticks 0,
            ' which is also what GetDate returns on failure) falls back to the current time. For
            ' example, days "30" gives a cutoff thirty days after the base date and "-7" one a
            ' week before it. Stock expiring on or before the cutoff is returned.
            If Not IsNothing(_ExpDate) AndAlso _ExpDate.Ticks > 0 Then
                CurrentDate = _ExpDate.AddDays(days)
            Else
                CurrentDate = Date.Now.AddDays(days)
            End If


            'Get The List Of Items That are expired
            strSql = " SELECT PSTMEDSTOCK.ITC_BATCHNO,    "
            strSql &= "         PSTMEDSTOCK.ITD_EXPDATE,    "
            strSql &= "         PSTMEDSTOCK.ITN_QTY,    "
            strSql &= "         PSTMEDSTOCK.ITN_PRATE,   "
            strSql &= "          case when PSTMEDSTOCK.ITC_PURTYPE='N' then 'NO' "
            strSql &= "             when PSTMEDSTOCK.ITC_PURTYPE='B' then 'BOX' "
            strSql &= "              when PSTMEDSTOCK.ITC_PURTYPE='P' then 'PACK' "
            strSql &= "               end ITC_PURTYPE, "
            strSql &= "         PSTMEDSTOCK.ITN_STRIP,    "
            strSql &= "         PSTMEDSTOCK.ITN_PACK,    "
            strSql &= "         MEDDESC.ITC_DESC, "
            strSql = strSql + "            MEDDESC.MF_CODE, "
            strSql = strSql + "          pstmedstock.itn_qty * PSTMEDSTOCK.ITN_PRATE AMOUNT,  "
            strSql = strSql + "            MEDCATEGORY.MCC_ALIAS, "
            strSql = strSql + "         'PST' outlet,SUPPLIER.SUC_NAME,PSTMEDSTOCK.st_code, "
            strSql = strSql + "        initcap( MEDMANUF.MFC_DESC)MFC_DESC ,initcap(PSTPARAM.PSC_DESC)PSC_DESC,NVL(MEDCATEGORY.MCC_BATCHRQD,'Y')MCC_BATCHRQD "
            strSql = strSql + "    FROM PSTMEDSTOCK,MEDDESC,MEDCATEGORY,SUPPLIER,MEDMANUF,pstparam "
            ' (+) is Oracle's outer-join marker, so stock with no matching supplier is still
            ' listed, with an empty supplier name.
            strSql = strSql + "   WHERE ( SUPPLIER.SU_CODE(+) = PSTMEDSTOCK.SU_CODE ) and   "
            strSql = strSql + "         ( MEDDESC.IT_CODE = PSTMEDSTOCK.IT_CODE ) and   "
            strSql = strSql + "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
            ' The cutoff is embedded as a dd/MM/yyyy literal formatted with the invariant culture,
            ' so it matches the to_date mask whatever the server culture. This line also opens a
            ' parenthesised group that the type branches below close with their trailing ")".
            strSql = strSql + "         ( ( PSTMEDSTOCK.ITD_EXPDATE <= to_date('" & CurrentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy' ) ) AND   "
            strSql = strSql + "         ( MEDCATEGORY.MCC_BATCHRQD = 'Y' ) AND "
            strSql = strSql + "         (MEDMANUF.MF_CODE =MEDDESC.MF_CODE ) and "
            strSql = strSql + "         PSTPARAM.ST_CODE =PSTMEDSTOCK.st_code and "
            ' Type "R" restricts the store stock query to one store, and any other type covers all
            ' stores of the hospital. With two ? marks here, stcode must be bound before HoCode.
            If type = "R" Then

                strSql = strSql + "   ( PSTMEDSTOCK.ITN_QTY > 0) and PSTMEDSTOCK.st_code=? and PSTMEDSTOCK.psc_mhcode=?)   "
                _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))

            Else

                strSql = strSql + "            ( PSTMEDSTOCK.ITN_QTY > 0) and PSTMEDSTOCK.psc_mhcode=?)   "
                _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))

            End If

            ' Type "C" appends the PHAMEDSTOCK outlet rows with UNION ALL, so it returns store
            ' stock for the whole hospital plus outlet stock. The second select must keep the same
            ' 17 columns in the same order, since column names and ORDER BY positions come from
            ' the first select.
            If type = "C" Then
                strSql = strSql + " union all "
                strSql = strSql + "  SELECT PHAMEDSTOCK.ITC_BATCHNO,    "
                strSql = strSql + "         PHAMEDSTOCK.ITD_EXPDATE,    "
                strSql = strSql + "         PHAMEDSTOCK.ITN_QTY,    "
                strSql = strSql + "         PHAMEDSTOCK.ITN_PRATE,    "
                strSql &= "          case when PHAMEDSTOCK.ITC_PURTYPE='N' then 'NO' "
                strSql &= "             when PHAMEDSTOCK.ITC_PURTYPE='B' then 'BOX' "
                strSql &= "              when PHAMEDSTOCK.ITC_PURTYPE='P' then 'PACK' "
                strSql &= "               end ITC_PURTYPE, "
                strSql = strSql + "         PHAMEDSTOCK.ITN_STRIP,    "
                strSql = strSql + "         PHAMEDSTOCK.ITN_PACK,    "
                strSql = strSql + "         MEDDESC.ITC_DESC, "
                strSql = strSql + "            MEDDESC.MF_CODE, "
                strSql = strSql + "            phamedstock.itn_qty * PHAMEDSTOCK.ITN_PRATE AMOUNT, "
                strSql = strSql + "              MEDCATEGORY.MCC_ALIAS, "
                strSql = strSql + "         outlet.ouc_alias, "
                strSql = strSql + "            SUPPLIER.SUC_NAME,PHAMEDSTOCK.PHC_STCODE  , "
                strSql = strSql + "       initcap(  MEDMANUF.MFC_DESC )MFC_DESC ,initcap(PSTPARAM.PSC_DESC)PSC_DESC,NVL(MEDCATEGORY.MCC_BATCHRQD,'Y')MCC_BATCHRQD  "
                strSql = strSql + "    FROM PHAMEDSTOCK,    "
                strSql = strSql + "         MEDDESC,    "
                strSql = strSql + "         MEDCATEGORY,  "
                strSql = strSql + "            outlet,SUPPLIER,MEDMANUF,pstparam "
                strSql = strSql + "   WHERE ( SUPPLIER.SU_CODE(+) = PHAMEDSTOCK.SU_CODE ) and   "
                strSql = strSql + "         ( MEDDESC.IT_CODE = PHAMEDSTOCK.IT_CODE ) and   "
                strSql = strSql + "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
                strSql = strSql + "            ( phamedstock.ou_code = outlet.ou_code) and "
                strSql = strSql + "         ( ( PHAMEDSTOCK.ITD_EXPDATE <= to_date('" & CurrentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy' ) ) AND   "
                strSql = strSql + "         ( MEDCATEGORY.MCC_BATCHRQD = 'Y' ) AND "
                ' Here the manufacturer join is outer, unlike the store half, so outlet rows whose
                ' item has no manufacturer still appear.
                strSql = strSql + "           (MEDMANUF.MF_CODE(+) =MEDDESC.MF_CODE ) and "
                strSql = strSql + "             PSTPARAM.ST_CODE =PHAMEDSTOCK.PHC_STCODE and "
                strSql = strSql + "   ( PHAMEDSTOCK.ITN_QTY > 0) and PHAMEDSTOCK.phc_mhcode=?)     "
                ' This value follows the HoCode bound in the Else branch above, matching the
                ' placeholder order in the combined text.
                _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))

            End If
            ' Positions 13 and 8 are SUC_NAME and ITC_DESC, so rows sort by supplier name and then
            ' item description across both halves of the union.
            strSql = strSql + "order by 13,8 "
            _OleDbCommand.CommandText = strSql


            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtExpItems.Load(dr)
            End Using
            Return dtExpItems

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Gets System Date
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDate() As Date
        ' Local connection, command and settings shadow the fields, so this method neither uses
        ' nor disposes the shared command.
        Dim _appSetting As New AppSettings()
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim bresult As Date
        Dim strSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' sysdate from dual returns the database server's clock, not the web server's.
            strSql = " select sysdate from dual "
            _OleDbCommand.CommandText = strSql
            bresult = _OleDbCommand.ExecuteScalar()
            Return bresult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing from a Date function yields the default Date with Ticks 0.
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Get The Challan Sl No.
    ''' </summary>
    ''' <returns>Challan Slno.</returns>
    ''' <remarks></remarks>
    Public Function Getstoreno(ByVal stcode As String) As DataTable
        Dim result As DataTable
        Dim strsql As String = ""
        Dim dtslno As New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' Returns the next serial as the stored psn_lsino plus one in a six-digit zero-padded
            ' format, along with PSC_SIAMT and PSC_STREQFULL for the store. For example, 41
            ' becomes 000042, and Oracle's number format also reserves a leading sign position.
            ' Nothing is written back, so the number is not reserved by this read.
            strsql = " select to_char ( psn_lsino + 1 , '000000' )psn_lsino,PSTPARAM.PSC_SIAMT,PSC_STREQFULL from pstparam where st_code =?  "
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))

            _OleDbCommand.CommandText = strsql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtslno.Load(dr)
            End Using
            result = dtslno
            Return result

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function


    Public Function GetSISlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim _appSetting As New AppSettings()
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim bresult As String
        Dim strSql As String = ""
        Dim newslno As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The value comes from the database function FB_LAST_SISLNO, called with finyear and
            ' then HoCode. ExecuteScalar returns its single value, which is converted implicitly
            ' to String.
            strSql = "Select FB_LAST_SISLNO(?,?) from dual"
            _OleDbCommand.Parameters.AddWithValue("?", If(finyear, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            _OleDbCommand.CommandText = strSql
            newslno = _OleDbCommand.ExecuteScalar()
            bresult = newslno
            Return bresult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a store request by SR_NO and store code, joined to OUTLET through OU_CODE. It
    ''' returns the request's status flags, with nulls in the cancel and authorisation columns read
    ''' as 'N', plus the outlet description and stock flag.
    ''' </summary>
    Public Function getstorereqno(ByVal SRNO As String, ByVal STCODE As String, Optional ByVal srcSlno As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtSRNO As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strSql = " SELECT SRC_SLNO, "
            strSql &= "       SRC_CLOSE, "
            strSql &= "       NVL (SRC_CANCEL, 'N')SRC_CANCEL, "
            strSql &= "       NVL (SRD_DEPAUTH, 'N')SRD_DEPAUTH, "
            strSql &= "       NVL (SRD_GENAUTH, 'N')SRD_GENAUTH ,STRMEDMAST.OU_CODE , SRD_DATE , SRC_REQTO,  OUTLET.OUC_DESC , NVL( OUTLET.OUC_STOCK ,'N')OUC_STOCK, SRC_DESTMHCODE,STRMEDMAST.SRC_MHCODE "
            strSql &= "  FROM STRMEDMAST ,OUTLET"
            strSql = strSql & " WHERE SR_NO = ? AND OUTLET.OU_CODE =STRMEDMAST.OU_CODE AND  STRMEDMAST.ST_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(SRNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(STCODE, ""))
            ' With srcSlno given, five values are bound in this order: SRNO, STCODE, srcSlno,
            ' SRNO, STCODE. Without it, only four are bound.
            If srcSlno <> "" Then
                strSql = strSql & " And Strmedmast.Src_Slno = ? "
                _OleDbCommand.Parameters.AddWithValue("?", srcSlno)
            End If
            ' Only rows with the latest SRD_DATE for this SR_NO and store are kept. The subquery
            ' ignores srcSlno, so a srcSlno whose row is not the latest yields an empty table.
            strSql &= "       AND SRD_DATE = "
            strSql &= "              (SELECT MAX (SRD_DATE) "
            strSql &= "                 FROM STRMEDMAST "
            strSql = strSql & "                WHERE SR_NO = ? AND STRMEDMAST.ST_CODE = ?) "
            _OleDbCommand.Parameters.AddWithValue("?", If(SRNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(STCODE, ""))

            _OleDbCommand.CommandText = strSql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtSRNO.Load(dr)
            End Using
            Return dtSRNO

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Performs the same lookup, with the same parameter order, as getstorereqno, but joins
    ''' PSTPARAM through SRC_REQSTCODE. It therefore returns the requesting store's description and
    ''' code instead of outlet details, and a request whose SRC_REQSTCODE has no PSTPARAM row is not
    ''' returned.
    ''' </summary>
    Public Function GetStoreReqNumberofStoreRequest(ByVal SRNO As String, ByVal STCODE As String, Optional ByVal srcSlno As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtSRNO As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strSql = " SELECT SRC_SLNO, "
            strSql &= "       SRC_CLOSE, "
            strSql &= "       NVL (SRC_CANCEL, 'N')SRC_CANCEL, "
            strSql &= "       NVL (SRD_DEPAUTH, 'N')SRD_DEPAUTH, "
            strSql &= "       NVL (SRD_GENAUTH, 'N')SRD_GENAUTH ,STRMEDMAST.OU_CODE , SRD_DATE , SRC_REQTO,  PSTPARAM.PSC_DESC , SRC_DESTMHCODE,SRC_REQSTCODE , SRC_MHCODE "
            strSql &= "  FROM STRMEDMAST,PSTPARAM "
            strSql = strSql & " WHERE SR_NO = ? AND PSTPARAM.ST_CODE = STRMEDMAST.SRC_REQSTCODE AND STRMEDMAST.ST_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(SRNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(STCODE, ""))
            If srcSlno <> "" Then
                strSql = strSql & " And Strmedmast.Src_Slno = ? "
                _OleDbCommand.Parameters.AddWithValue("?", srcSlno)
            End If
            ' Applies the same latest-date restriction as getstorereqno, and again srcSlno is not
            ' part of the subquery.
            strSql &= "       AND SRD_DATE = "
            strSql &= "              (SELECT MAX (SRD_DATE) "
            strSql &= "                 FROM STRMEDMAST "
            strSql = strSql & "                WHERE SR_NO = ? AND STRMEDMAST.ST_CODE = ?) "
            _OleDbCommand.Parameters.AddWithValue("?", If(SRNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(STCODE, ""))

            _OleDbCommand.CommandText = strSql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtSRNO.Load(dr)
            End Using
            Return dtSRNO

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

End Class
