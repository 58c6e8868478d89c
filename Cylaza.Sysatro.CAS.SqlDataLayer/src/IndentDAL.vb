' Runs read-only OLE DB queries for store requisition screens: a count of pending requests for an
' outlet, a filtered list of requests, lookups of active stores, pharmacies and outlets, the next
' requisition serial number, and a capped stock search for one store. Each method opens its own
' connection from AppSettings.GetConnectionString. It binds positional "?" parameters in the same
' order their placeholders appear in the SQL text, and disposes the command and connection in
' Finally. Failures are logged through SaveTextToFile together with the current request's raw URL,
' and the method returns Nothing instead of throwing. When GetHospitalSettings reports a central
' hospital, several queries are narrowed by the session's "HoCode", so callers need a live
' HttpContext whose session holds that value.
#Region " Imports "

Imports Cylaza.Sysatro.CAS.Core.Utilities
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Web.HttpContext

#End Region

Partial Public Class IndentDAL

#Region " Private Members  "
    Dim sClinicalUser As String = ""
    Dim erstring As String = ""
#End Region


#Region ""




    ''' <summary>
    ''' Counts sismedmast rows for the outlet whose sic_cancel is null or 'N' and whose sic_mark is
    ''' 'N', and returns the count as text. COUNT always yields one row, so an outlet with no
    ''' pending rows gives "0" rather than Nothing. For example, three matching rows return "3".
    ''' </summary>
    Public Function PendingStoreReqestMaster(ByVal outlet As String) As String
        Dim _sAppSettings As New AppSettings()
        Dim dt As DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim ocon As New OleDbConnection
        Dim mRoleText As String = ""
        Dim PendingStoreReqCount As String
        Dim SQLstring As String = ""
        dt = New DataTable

        Try
            ocon.ConnectionString = _sAppSettings.GetConnectionString()
            ocon.Open()
            Cmd.Connection = ocon


            SQLstring = "  select count (ou_code) from sismedmast where ou_code =? and nvl ( sic_cancel , 'N' ) ='N' and sic_mark ='N'"
            ' OLE DB binds by position, not by name, so "?" as the name is only a label and this
            ' single value fills the single placeholder.
            Cmd.Parameters.AddWithValue("?", outlet)

            Cmd.CommandText = SQLstring
            PendingStoreReqCount = Cmd.ExecuteScalar().ToString
            Return PendingStoreReqCount


        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            PendingStoreReqCount = Nothing
        Finally
            Cmd.Dispose()
            ocon.Dispose()
        End Try


        ' The failure path reaches here after Finally, so a caller sees Nothing instead of a count
        ' string and must check for it before parsing.
        Return Nothing
    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' With no DTO given, no DTO filter and no date limit apply. StoreRqtTo, StoreCode,
    ''' StoreReqStCode, StoreReqFinYear, StoreReqSlno and SrCode are all trimmed without null
    ''' checks. On any failure the error is logged and Nothing is returned.
    ''' </summary>
    Public Function GetStoreRequestsList(Optional ByVal _storeReqDto As StoreNewRequisitionDto = Nothing, Optional ByVal frmPrint As Boolean = True) As DataTable

        Dim _sAppSettings As New AppSettings()
        Dim dt As DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim ocon As New OleDbConnection
        Dim mRoleText As String = ""
        Dim SQLstring As String = ""
        dt = New DataTable

        Try

            ocon.ConnectionString = _sAppSettings.GetConnectionString()
            ocon.Open()
            Cmd.Connection = ocon

            ' The (+) outer joins keep requests whose outlet, store or pharmacy has no lookup row;
            ' their OutletName, StoreDesc or PharmDesc come back null. RowSlno uses the same
            ' descending SRC_SLNO order as the final ORDER BY, so row 1 is the highest serial.
            SQLstring = "SELECT"
            SQLstring = SQLstring & " ROW_NUMBER() OVER(ORDER BY  STRMEDMAST.SRC_SLNO DESC) as RowSlno,"
            SQLstring = SQLstring & " STRMEDMAST.OU_CODE OutletCode,"
            SQLstring = SQLstring & " Outlet.ouc_desc OutletName, "
            SQLstring = SQLstring & " STRMEDMAST.SRC_TYPE ReqType,"
            SQLstring = SQLstring & " STRMEDMAST.SRC_REQUEST ReqUser, "
            SQLstring = SQLstring & " STRMEDMAST.SRC_REQTO ReqTo,"
            SQLstring = SQLstring & " STRMEDMAST.ST_CODE StoreCode,"
            SQLstring = SQLstring & " PSTPARAM.PSC_DESC StoreDesc,"
            SQLstring = SQLstring & " STRMEDMAST.SRC_PHACODE PharmCode,"
            SQLstring = SQLstring & " PHARMACY.PHC_NAME PharmDesc,"
            SQLstring = SQLstring & " STRMEDMAST.SR_NO SrNo,"
            SQLstring = SQLstring & " SRD_DATE ReqDate,"
            SQLstring = SQLstring & " STRMEDMAST.SRC_SLNO StoreReqSlno,"
            SQLstring = SQLstring & " STRMEDMAST.US_CODE UserCode,"
            SQLstring = SQLstring & " nvl(STRMEDMAST.SRC_CANCEL,'N') ReqCancel, "
            SQLstring = SQLstring & " STRMEDMAST.SRC_FINYEAR FinYear,"
            ' NVL supplies defaults for absent flags: priority 'L', close 'N', and cancel 'N' from
            ' the line above, so callers can compare these columns without null checks.
            SQLstring = SQLstring & " NVL(STRMEDMAST.SRD_PRIORITY,'L') ReqPriprity,STRMEDMAST.SRC_REQSTCODE,SRC_DESTMHCODE,nvl(SRC_CLOSE,'N') SRC_CLOSE,"
            SQLstring = SQLstring & " SRN_ORDERFORDAY,SRD_SALEFDATE,SRD_SALETDATE"
            SQLstring = SQLstring & " FROM STRMEDMAST, Outlet, PSTPARAM, PHARMACY"
            SQLstring = SQLstring & " WHERE STRMEDMAST.OU_CODE=Outlet.ou_code(+)"
            SQLstring = SQLstring & " AND STRMEDMAST.ST_CODE=PSTPARAM.ST_CODE(+)"
            SQLstring = SQLstring & " AND STRMEDMAST.SRC_PHACODE= PHARMACY.PH_CODE(+)"
            ' With no DTO given, none of the DTO filters below are applied.
            If _storeReqDto IsNot Nothing Then
                ' A blank StoreRqtTo adds no destination filter. "P" limits to pharmacy requests
                ' and matches StoreCode against SRC_PHACODE. Any other non-blank value, for
                ' example "S" or "X", limits to 'S' and matches StoreCode against ST_CODE instead.
                If (_storeReqDto.StoreRqtTo.Trim.Length > 0) Then
                    If _storeReqDto.StoreRqtTo.Trim = "P" Then
                        SQLstring = SQLstring & " AND STRMEDMAST.SRC_REQTO='P' "
                        If _storeReqDto.StoreCode.Trim.Length > 0 Then
                            SQLstring = SQLstring & " AND STRMEDMAST.SRC_PHACODE=? "
                            Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreCode.Trim)
                        End If
                    Else
                        SQLstring = SQLstring & " AND STRMEDMAST.SRC_REQTO='S' "
                        If _storeReqDto.StoreCode.Trim.Length > 0 Then
                            SQLstring = SQLstring & " AND STRMEDMAST.ST_CODE=? "
                            Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreCode.Trim)
                        End If
                    End If
                End If
                ' Uses And, not AndAlso, so StoreReqStCode.Trim is evaluated even when outletCode
                ' is Nothing. A set StoreReqStCode wins over the outlet. For example, outletCode
                ' "01" with StoreReqStCode "" filters OU_CODE and requires SRC_REQSTCODE to be
                ' null. With StoreReqStCode "S2", only SRC_REQSTCODE='S2' applies and the outlet
                ' is ignored.
                If Not IsNothing(_storeReqDto.outletCode) And _storeReqDto.StoreReqStCode.Trim.Length <= 0 Then
                    If _storeReqDto.outletCode.Trim.Length > 0 Then
                        SQLstring = SQLstring & " AND STRMEDMAST.OU_CODE=? "
                        Cmd.Parameters.AddWithValue("?", _storeReqDto.outletCode.Trim)
                        ' Together with the outlet match, this keeps only requests that carry no
                        ' requesting-store code.
                        SQLstring = SQLstring & " AND STRMEDMAST.SRC_REQSTCODE IS NULL "
                    End If
                ElseIf (_storeReqDto.StoreReqStCode.Trim.Length > 0) Then
                    SQLstring = SQLstring & " AND STRMEDMAST.SRC_REQSTCODE=? "
                    Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqStCode.Trim)
                End If
                ' Each optional filter appends its placeholder and at once adds its value, so
                ' placeholder order and parameter order stay aligned however many filters are
                ' active.
                If (_storeReqDto.StoreReqFinYear.Trim.Length > 0) Then
                    SQLstring = SQLstring & " AND STRMEDMAST.src_finyear=?"
                    Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqFinYear.Trim)
                End If

                If (_storeReqDto.StoreReqSlno.Trim.Length > 0) Then
                    SQLstring = SQLstring & " AND STRMEDMAST.SRC_SLNO=?"
                    Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim)
                End If

                If (_storeReqDto.SrCode.Trim.Length > 0) Then
                    ' Compares only the last six characters of SR_NO, so SrCode must be given as
                    ' those six characters. For example, an SR_NO ending in "000123" matches
                    ' SrCode "000123".
                    SQLstring = SQLstring & " and SUBSTR(SR_NO,-6)  = ? "
                    Cmd.Parameters.AddWithValue("?", _storeReqDto.SrCode.Trim)
                End If

                ' Len(Trim()) returns 0 for Nothing, so unlike the fields above a missing
                ' StoreDestMhcode simply skips the filter. The value is bound untrimmed.
                If (Len(Trim(_storeReqDto.StoreDestMhcode)) > 0) Then
                    SQLstring = SQLstring & " and STRMEDMAST.SRC_DESTMHCODE  = ? "
                    Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreDestMhcode)
                End If
            End If

            ' Dates are inlined as text. InvariantCulture keeps them in dd/MM/yyyy to match
            ' the TO_DATE mask whatever the server culture. The range covers whole days: equal
            ' From and To dates return that entire day. When frmPrint is False or no DTO is
            ' given, no date limit applies.
            If (frmPrint = True) AndAlso _storeReqDto IsNot Nothing Then
                SQLstring = SQLstring & " AND STRMEDMAST.SRD_DATE >= TO_DATE ('" & _storeReqDto.StoreReqFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                SQLstring = SQLstring & " AND STRMEDMAST.SRD_DATE <= TO_DATE ('" & _storeReqDto.StoreReqToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            SQLstring = SQLstring & " ORDER BY STRMEDMAST.SRC_SLNO DESC "

            Cmd.CommandText = SQLstring
            ' DataTable.Load reads every row before the Using block closes the reader, so the
            ' returned table stays usable after the connection is disposed.
            Using dr As OledbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            Cmd.Dispose()
            ocon.Dispose()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns StoreCode and StoreDesc for stores flagged ST_INTENT='Y' in PSTPARAM that are also
    ''' active in STORE. Null flags count as 'N'. Rows are sorted by PSC_DESC, which is not itself
    ''' returned. A blank storeCode lists every such store.
    ''' </summary>
    Public Function GetAllStores(Optional ByVal storeCode As String = "", Optional ByVal ClinicCode As String = "") As DataTable
        Dim dtStores As New DataTable()
        Dim _sAppSettings As New AppSettings()
        Dim mCmd As New OleDb.OleDbCommand
        Dim oconssp As New OleDbConnection
        Dim SQLstring As String = ""

        Try
            oconssp.ConnectionString = _sAppSettings.GetConnectionString()
            oconssp.Open()
            mCmd.Connection = oconssp

            ' Displaying only Intent stores
            SQLstring = "SELECT"
            SQLstring = SQLstring & " PSTPARAM.ST_CODE StoreCode,"
            SQLstring = SQLstring & " STORE.STC_DESC StoreDesc"
            SQLstring = SQLstring & " FROM PSTPARAM,STORE"
            SQLstring = SQLstring & " WHERE nvl(ST_INTENT,'N') ='Y'"
            SQLstring = SQLstring & " AND PSTPARAM.ST_CODE=STORE.ST_CODE"
            SQLstring = SQLstring & " AND NVL(STORE.STC_STATUS,'N')='Y'"

            If storeCode.Trim().Length > 0 Then
                SQLstring += " AND PSTPARAM.ST_CODE=?"
                mCmd.Parameters.AddWithValue("?", storeCode.Trim())
            End If
            ' Hospital settings are read on each call. Outside central mode no clinic filter
            ' applies. In central mode ClinicCode is used when given, otherwise the session
            ' "HoCode". A missing session value makes ToString throw, which is logged, and the
            ' method returns Nothing.
            If GetHospitalSettings().CentralHospital = True Then
                If ClinicCode.Trim().Length > 0 Then
                    SQLstring += " AND PSTPARAM.PSC_MHCODE=?"
                    mCmd.Parameters.AddWithValue("?", ClinicCode.Trim())
                Else
                    SQLstring += " AND PSTPARAM.PSC_MHCODE=?"
                    mCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            End If
            SQLstring += " order by PSTPARAM.PSC_DESC"
            mCmd.CommandText = SQLstring

            Using drStores As OledbDataReader = mCmd.ExecuteReader()
                dtStores.Load(drStores)
            End Using
            Return dtStores

        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mCmd.Dispose()
            oconssp.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists active pharmacies whose PHC_LISTININDENT is 'S', sorted by name. The optional
    ''' arguments narrow by code, exclude an outlet, and in central mode restrict to a clinic code,
    ''' falling back to the session "HoCode".
    ''' </summary>
    Public Function GetAllPharmacies(Optional ByVal pharmCode As String = "", Optional ByVal ClinicCode As String = "", Optional ByVal OuCode As String = "") As DataTable
        Dim dtPharmacy As New DataTable
        Dim _sAppSettings As New AppSettings()
        Dim mCmd As New OleDb.OleDbCommand
        Dim ocon As New OleDbConnection
        Dim SQLstring As String = ""

        Try
            ocon.ConnectionString = _sAppSettings.GetConnectionString()
            ocon.Open()
            mCmd.Connection = ocon

            SQLstring = "SELECT PHARMACY.PH_CODE PharmCode,"
            SQLstring = SQLstring & "  PHARMACY.PHC_NAME PharmName,"
            SQLstring = SQLstring & "PHARMACY.OU_CODE OutLetCode"
            SQLstring = SQLstring & "  FROM PHARMACY "
            SQLstring = SQLstring & " WHERE PHC_LISTININDENT='S' "
            SQLstring = SQLstring & " AND NVL(PHC_STATUS,'N')='Y'"

            If pharmCode.Trim().Length > 0 Then
                SQLstring = SQLstring & " AND PHARMACY.PH_CODE=? "
                mCmd.Parameters.AddWithValue("?", pharmCode.Trim())
            End If

            ' The single placeholder inside NOT IN binds one value. "01" excludes pharmacies of
            ' outlet 01, while a text such as "01,02" is compared as one whole code, not as a
            ' list.
            If OuCode.Trim().Length > 0 Then

                SQLstring = SQLstring & " AND PHARMACY.OU_CODE not in (?)"
                mCmd.Parameters.AddWithValue("?", OuCode.Trim())

            End If
            If GetHospitalSettings().CentralHospital = True Then
                If ClinicCode.Trim().Length > 0 Then
                    SQLstring = SQLstring & " AND PHARMACY.PRC_MHCODE=?"
                    mCmd.Parameters.AddWithValue("?", ClinicCode.Trim())
                Else
                    SQLstring = SQLstring & " AND PHARMACY.PRC_MHCODE=?   "
                    mCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            End If
            SQLstring = SQLstring & "  ORDER BY  PHARMACY.PHC_NAME ASC "

            mCmd.CommandText = SQLstring
            Using dr As OledbDataReader = mCmd.ExecuteReader()
                dtPharmacy.Load(dr)
            End Using
            Return dtPharmacy

        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mCmd.Dispose()
            ocon.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns code, description, alias and type for outlets whose OUC_STATUS is 'Y', sorted by
    ''' description. A null OUC_TYPE is reported as 'O'. A non-blank outletCode narrows the result
    ''' to that outlet.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal outletCode As String = "") As DataTable

        Dim _sAppSettings As New AppSettings()
        Dim dt As DataTable
        Dim mCmd As New OleDb.OleDbCommand

        Dim mOcn As New OleDbConnection
        Dim mSqlstring As String = ""
        dt = New DataTable

        Try
            mOcn.ConnectionString = _sAppSettings.GetConnectionString()
            mOcn.Open()
            mCmd.Connection = mOcn


            mSqlstring = " Select A.OU_CODE, A.OUC_DESC, "
            mSqlstring = mSqlstring & "A.OUC_ALIAS,NVL(A.OUC_TYPE,'O') OUC_TYPE from Outlet A "
            mSqlstring = mSqlstring & " where A.OUC_STATUS='Y' "

            If (outletCode.Trim.Length > 0) Then
                mSqlstring = mSqlstring & " AND A.OU_CODE=?"
                ' The argument is tested after trimming but bound as given, so surrounding spaces
                ' reach the comparison with OU_CODE.
                mCmd.Parameters.AddWithValue("?", outletCode)
            End If

            mSqlstring = mSqlstring & "order by  A.OUC_DESC "


            mCmd.CommandText = mSqlstring
            Using dr As OledbDataReader = mCmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mCmd.Dispose()
            mOcn.Dispose()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' GetNewStoreRequisitionNo() - Returns New Store Requisition Serial No
    ''' </summary>
    Public Function GetNewStoreRequisitionNo() As String

        Dim dtNewSreqslno As New DataTable()
        Dim _sAppSettings As New AppSettings()
        Dim mCmd As New OleDb.OleDbCommand
        Dim mOcn As New OleDbConnection()
        Dim mStrSreqslno As String = ""

        Dim _mSettingsDAL As New SettingsDAL()

        Dim mSreqslno As String
        Dim SQLstring As String = ""

        Try
            Dim mSettingsDao As New SettingsDAL
            mOcn.ConnectionString = _sAppSettings.GetConnectionString()
            mOcn.Open()
            mCmd.Connection = mOcn

            ' In central mode the number comes from the database function Fn_Getbillnost for the
            ' session "HoCode". Otherwise it is one more than the highest sr_no for the web
            ' server's current calendar year, where a year with no rows starts from '000000'.
            If GetHospitalSettings().CentralHospital = True Then
                SQLstring = " select Fn_Getbillnost('SRQ',?) from DUAL "
                mCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            Else
                ' TO_CHAR with mask '000000' zero-pads to six digits and reserves a leading sign
                ' position, so a maximum of "000041" becomes " 000042" with a leading blank. The
                ' year is inlined from Date.Now.Year, not read from the database clock.
                SQLstring = "select to_char ( to_number ( nvl ( max ( sr_no ) , '000000' ) ) + 1 , '000000' ) from STRMEDMAST where src_finyear ='" & Date.Now.Year & "'  "
            End If

            mCmd.CommandText = SQLstring


            ' CStr turns a Nothing result into "", which the check below turns into an exception.
            ' Either failure is logged in the Catch, and the caller receives Nothing rather than
            ' an empty number.
            mSreqslno = CStr(mCmd.ExecuteScalar())
            If (mSreqslno = "") Then
                Throw New Exception(" NOT GETTING SR_NO FROM  Fn_Getbillnost ")
            End If

            mStrSreqslno = mSreqslno

            Return mStrSreqslno

        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mCmd.Dispose()
            mOcn.Dispose()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' MedStockFromStore(string Str_StoreCode, string Str_OuCode) - Retrieves the Medicine Stock from Store
    ''' </summary>
    ''' <param name="Str_StoreCode">string Str_StoreCode - Store Code</param>
    ''' <param name="Str_OuCode">string Str_OuCode - Outlet code</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MedStockFromStore(ByVal Str_StoreCode As String, ByVal Str_OuCode As String, Optional ByVal MedCat As String = "", Optional ByVal MedWord As String = "", Optional ByVal Mode As String = "", Optional ByVal Clinic As String = "") As DataTable

        Dim dtStoreData As New DataTable()
        Dim _sAppSettings As New AppSettings()
        Dim mCmd As New OleDb.OleDbCommand
        Dim oconssp As New OleDbConnection
        Dim SQLstring As String = ""
        Dim IsCentralHosp As Boolean
        Dim objOutletSettings As IndentOutletSettingsDto
        objOutletSettings = New IndentOutletSettingsDto
        Try
            oconssp.ConnectionString = _sAppSettings.GetConnectionString()
            oconssp.Open()
            mCmd.Connection = oconssp

            ' The central flag and outlet settings are read once here and then steer several
            ' parameter branches below. Their order must match the placeholder order in the text
            ' being built.
            IsCentralHosp = GetHospitalSettings().CentralHospital

            objOutletSettings = GetOutletSettings("", "")

            ' The search is built as an inner SELECT so the later ORDER BY can use the MEDDESC and
            ' MEDALIAS aliases. The outer ROWNUM wrapper then keeps the first 50 rows after
            ' sorting.
            SQLstring = "Select * From (SELECT"
            SQLstring = SQLstring & " MEDDESC.ITC_DESC MEDDESC,"
            SQLstring = SQLstring & " MEDDESC.IT_CODE MEDCODE,"
            SQLstring = SQLstring & " MEDDESC.ITC_ALIAS MEDALIAS,"
            SQLstring = SQLstring & " MEDDESC.ITN_LPRATE MEDRATE,"
            SQLstring = SQLstring & " MEDDESC.TX_CODE MEDTAXCODE,"
            ' DECODE with NVL turns a null or zero strip or pack count into 1, while other values
            ' pass through. For example 0 → 1, null → 1, 10 → 10. BOX below multiplies the raw
            ' columns, so it can be null or 0 where MEDSTRIPS or MEDPACK show 1.
            SQLstring = SQLstring & " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
            SQLstring = SQLstring & " DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) MEDPACK,"
            SQLstring = SQLstring & " MEDDESC.ITC_SALTAX MEDSALETAX,"
            SQLstring = SQLstring & " MEDDESC.ITN_MRPACK MEDMRPACK,"
            SQLstring = SQLstring & " MEDDESC.ITN_MRP MEDMRP,"
            SQLstring = SQLstring & " TAX.TXC_DESC TAXDESC,"
            SQLstring = SQLstring & " TAX.TXN_PURPER,"
            SQLstring = SQLstring & " TAX.TXN_SALPER,"
            SQLstring = SQLstring & " MEDCATEGORY.MCC_STOCKABLE,"
            SQLstring = SQLstring & " MEDCATEGORY.MCC_BATCHRQD, "
            SQLstring = SQLstring & " MEDDESC.ITC_BREAKABLE,"
            SQLstring = SQLstring & " MEDDESC.ITN_BREAKQTY,"
            SQLstring = SQLstring & " MEDDESC.MC_CODE,"
            SQLstring = SQLstring & " MEDCATEGORY.MCC_ALIAS,MEDCATEGORY.MCC_DESC,"
            SQLstring = SQLstring & " MEDSTORE.ST_CODE STORECODE,"
            SQLstring = SQLstring & " '' SOQ,UOM.UNC_ALIAS,(ITN_STRIP*ITN_PACK) BOX,QOH.ITN_QOH QOH, "
            SQLstring = SQLstring & " NVL(MEDDESC.ITC_ASSESTITEM,'N')  ITC_ASSESTITEM, "
            ' This scalar subquery gives O_QOH, the outlet's on-hand quantity for the same item.
            ' It is the first placeholder in the text, so the outlet code is bound first. If the
            ' outlet has no PHAMEDDETL row for the item, O_QOH is null rather than 0.
            SQLstring = SQLstring & " (SELECT NVL(ITN_QOH,0) FROM  PHAMEDDETL  "
            SQLstring = SQLstring & "     WHERE PHAMEDDETL.OU_CODE = ? "
            mCmd.Parameters.AddWithValue("?", Str_OuCode)
            SQLstring = SQLstring & "     AND PHAMEDDETL.IT_CODE =MEDDESC.IT_CODE "
            If IsCentralHosp = True Then
                SQLstring = SQLstring & " AND PHAMEDDETL.PHC_MHCODE = ?"
                mCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            SQLstring = SQLstring & " ) O_QOH "
            SQLstring = SQLstring & " FROM MEDDESC,TAX,MEDCATEGORY,MEDSTORE,UOM,"
            ' Inline view QOH supplies the store's on-hand quantity from PSTMEDDETL. It is joined
            ' on item and store, so an item without a PSTMEDDETL row for this store does not
            ' appear at all. In central mode it is limited to the given clinic or the session
            ' "HoCode".
            SQLstring = SQLstring & " (SELECT NVL(PSTMEDDETL.ITN_QOH,0) ITN_QOH ,IT_CODE,ST_CODE FROM PSTMEDDETL   "
            If IsCentralHosp = True Then
                If Clinic.Trim().Length > 0 Then
                    SQLstring = SQLstring & " WHERE PSC_MHCODE=? "
                    mCmd.Parameters.AddWithValue("?", Clinic.Trim())
                Else
                    SQLstring = SQLstring & " WHERE PSC_MHCODE=? "
                    mCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            End If
            SQLstring = SQLstring & " ) QOH "
            SQLstring = SQLstring & " WHERE TAX.TX_CODE = MEDDESC.TX_CODE"
            SQLstring = SQLstring & " AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            SQLstring = SQLstring & " AND UOM.UN_CODE=MEDDESC.UN_CODE "
            SQLstring = SQLstring & " AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
            SQLstring = SQLstring & " AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            SQLstring = SQLstring & " AND MEDDESC.IT_CODE=MEDSTORE.IT_CODE "
            SQLstring = SQLstring & " AND QOH.IT_CODE=MEDSTORE.IT_CODE  "
            SQLstring = SQLstring & " AND QOH.ST_CODE=MEDSTORE.ST_CODE  "
            ' Only items linked to this store through MEDSTORE are returned. Items must also be
            ' active (ITC_STATUS 'Y') and not blocked (ITC_BLOCK not 'Y'); null counts as 'N' for
            ' both.
            SQLstring = SQLstring & " AND MEDSTORE.ST_CODE = ?"
            mCmd.Parameters.AddWithValue("?", Str_StoreCode)


            ' An empty Mode searches the description, and any other value searches the alias. The
            ' word is upper-cased and wrapped in wildcards, so "para" matches any upper-cased
            ' description containing "PARA".
            If MedWord.Trim.Length > 0 Then
                If Mode = "" Then
                    SQLstring = SQLstring & " AND UPPER(MEDDESC.ITC_DESC) LIKE ?"
                Else
                    SQLstring = SQLstring & " AND UPPER(MEDDESC.ITC_ALIAS) LIKE ?"
                End If
                mCmd.Parameters.AddWithValue("?", "%" & MedWord.ToUpper & "%")
            End If

            If MedCat.Trim.Length > 0 Then
                ' The single placeholder inside IN binds one value, so MedCat must be one category
                ' code. A text such as "A,B" is compared as a single code.
                SQLstring = SQLstring & " AND MEDDESC.MC_CODE IN (?) "
                mCmd.Parameters.AddWithValue("?", MedCat.ToUpper)
            End If

            ' When OutletItemReq is set, only items the outlet already holds in PHAMEDDETL are
            ' offered. The subquery adds the outlet code and, in central mode, the session
            ' "HoCode" at this point in the parameter sequence.
            If CBool(objOutletSettings.OutletItemReq) Then
                SQLstring = SQLstring & " AND MEDDESC.IT_CODE IN ( "
                SQLstring = SQLstring & " SELECT IT_CODE FROM  PHAMEDDETL  "
                SQLstring = SQLstring & "     WHERE PHAMEDDETL.OU_CODE = ? "
                mCmd.Parameters.AddWithValue("?", Str_OuCode)
                If IsCentralHosp = True Then
                    SQLstring = SQLstring & " AND PHAMEDDETL.PHC_MHCODE = ?"
                    mCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
                SQLstring = SQLstring & " ) "
            End If
            SQLstring = SQLstring & ")"
            ' INSTR gives the position of the upper-cased word in the description or alias, so
            ' earlier matches sort first and ties fall back to name. For example, "PARA" ranks
            ' PARACETAMOL (position 1) before ANTIPARA (position 5). This parameter is bound last
            ' because its placeholder comes last.
            If MedWord.Trim.Length > 0 Then
                If Mode = "" Then
                    SQLstring = SQLstring & " Order By instr(MEDDESC,?),MEDDESC Asc"
                Else
                    SQLstring = SQLstring & "  Order By instr(MEDALIAS,?),MEDALIAS Asc"
                End If
                mCmd.Parameters.AddWithValue("?", MedWord.ToUpper)
            End If
            ' Without a search word there is no ORDER BY, so which 50 rows come back depends on
            ' the database's row order.
            SQLstring = "SELECT * FROM (" & SQLstring & ") WHERE ROWNUM <= 50"
            mCmd.CommandText = SQLstring
            Using dr As OledbDataReader = mCmd.ExecuteReader()
                dtStoreData.Load(dr)
            End Using


            Return dtStoreData

        Catch ex As Exception
            _sAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mCmd.Dispose()
            oconssp.Dispose()
        End Try

        Return Nothing

    End Function
#End Region

End Class
