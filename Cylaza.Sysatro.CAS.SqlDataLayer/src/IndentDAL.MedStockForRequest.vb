' Runs Oracle queries over OLE DB that return item stock for a store or a pharmacy, a list of
' pending requests and a list of outlets, each as a DataTable. Every method opens its own
' connection from AppSettings and builds its SQL by appending fragments. Each "?" fragment is
' paired with an AddWithValue call in the same order. When GetHospitalSettings reports a central
' hospital, extra hospital-code filters are added, using the Clinic argument or the session's
' HoCode. Any exception is logged through SaveTextToFile and the caller gets Nothing rather than
' an empty table.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer.CommonDAL
Imports System.Web.HttpContext
Partial Public Class IndentDAL
#Region "Indent"
    ''' <summary>
    ''' Looks up one item (matched on itCode, case-insensitively) in the store Str_StoreCode and
    ''' returns at most 50 rows, each with its catalogue, tax, category and unit data. Each row also
    ''' carries QOH, the store's quantity on hand, and O_QOH, the quantity held by outlet
    ''' Str_OuCode.
    ''' </summary>
    Public Function MedStockDetailsforRequest(ByVal Str_StoreCode As String, ByVal Str_OuCode As String, Optional ByVal MedCat As String = "", Optional ByVal itCode As String = "", Optional ByVal Mode As String = "", Optional ByVal Clinic As String = "") As DataTable
        Dim Dt_Data As DataTable = New DataTable
        Dim ClsApp As New AppSettings
        ' The command is OleDb, so its "?" markers are bound by position, not by name; every
        ' AddWithValue below must run in the same order as its marker appears in sSql.
        Dim Adp As Data.OleDb.OleDbConnection = New Data.OleDb.OleDbConnection
        Dim Cmd As Data.OleDb.OleDbCommand = New Data.OleDb.OleDbCommand
        Dim isCentral As Boolean
        Dim sSql As String = ""
        Try
            Adp.ConnectionString = ClsApp.GetConnectionString()
            Adp.Open()
            Cmd.Connection = Adp
            ' Read once and reused, so the same central/non-central answer decides every
            ' hospital-code filter in this query.
            isCentral = GetHospitalSettings().CentralHospital
            sSql = "SELECT"

            sSql += " MEDDESC.ITC_DESC MEDDESC,"
            sSql += " MEDDESC.IT_CODE MEDCODE,"
            sSql += " MEDDESC.ITC_ALIAS MEDALIAS,"
            sSql += " MEDDESC.ITN_LPRATE MEDRATE,"
            sSql += " MEDDESC.TX_CODE MEDTAXCODE,"
            ' NVL then DECODE turns both a null and a zero strip count into 1, so a missing value
            ' reads as 1, 0 reads as 1 and 10 stays 10; MEDPACK below works the same way.
            sSql += " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
            sSql += " DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) MEDPACK,"
            sSql += " MEDDESC.ITC_SALTAX MEDSALETAX,"

            sSql += " MEDDESC.ITN_MRPACK MEDMRPACK,"
            sSql += " MEDDESC.ITN_MRP MEDMRP,"

            sSql += " TAX.TXC_DESC TAXDESC,"
            sSql += " TAX.TXN_PURPER,"
            sSql += " TAX.TXN_SALPER,"
            sSql += " MEDCATEGORY.MCC_STOCKABLE,"
            sSql += " MEDCATEGORY.MCC_BATCHRQD, "
            sSql += " MEDDESC.ITC_BREAKABLE,"
            sSql += " MEDDESC.ITN_BREAKQTY,"
            sSql += " MEDDESC.MC_CODE,"
            sSql += " MEDCATEGORY.MCC_ALIAS,MEDCATEGORY.MCC_DESC,"
            sSql += " MEDSTORE.ST_CODE STORECODE,"
            ' BOX multiplies the raw ITN_STRIP and ITN_PACK, not the defaulted values above, so a
            ' null in either gives a null BOX. SOQ is returned as an empty column.
            sSql += " '' SOQ,UOM.UNC_ALIAS,(ITN_STRIP*ITN_PACK) BOX,QOH.ITN_QOH QOH, "
            sSql += " NVL(MEDDESC.ITC_ASSESTITEM,'N')  ITC_ASSESTITEM, "

            ' Scalar subquery for O_QOH: the outlet's own quantity of this item, read from
            ' PHAMEDDETL and correlated on MEDDESC.IT_CODE.
            sSql += " (SELECT NVL(ITN_QOH,0) FROM  PHAMEDDETL  "
            sSql += "     WHERE PHAMEDDETL.OU_CODE = ? "
            ' A Nothing outlet code is bound as an empty string, so the parameter always has a
            ' value.
            Cmd.Parameters.AddWithValue("?", If(Str_OuCode, ""))
            sSql += "     AND PHAMEDDETL.IT_CODE =MEDDESC.IT_CODE "
            ' In central mode the outlet quantity is also limited to the head-office code kept in
            ' session; if that session entry is missing, ToString throws, and the catch returns
            ' Nothing.
            If isCentral = True Then
                sSql += " AND PHAMEDDETL.PHC_MHCODE = ?"
                Cmd.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
            End If
            sSql += " ) O_QOH "

            sSql += " FROM MEDDESC,TAX,MEDCATEGORY,MEDSTORE,UOM,"
            ' Inline view QOH holds the store-level quantity per item and store, with a null
            ' quantity read as 0.
            sSql += " (SELECT NVL(PSTMEDDETL.ITN_QOH,0) ITN_QOH ,IT_CODE,ST_CODE FROM PSTMEDDETL   "

            ' Only in central mode is the store quantity limited to one hospital: the Clinic
            ' argument when it has text, otherwise the session HoCode. Outside central mode, all
            ' rows of PSTMEDDETL are joined.
            If isCentral = True Then
                If Clinic.Trim.Length > 0 Then
                    sSql += " WHERE PSC_MHCODE=? "
                    Cmd.Parameters.AddWithValue("?", Clinic.Trim)
                Else
                    sSql += " WHERE PSC_MHCODE=? "
                    Cmd.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                End If
            End If
            sSql += " ) QOH "

            sSql += " WHERE TAX.TX_CODE = MEDDESC.TX_CODE"
            sSql += " AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sSql += " AND UOM.UN_CODE=MEDDESC.UN_CODE "
            sSql += " AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
            sSql += " AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            sSql += " AND MEDDESC.IT_CODE=MEDSTORE.IT_CODE "
            sSql += " AND QOH.IT_CODE=MEDSTORE.IT_CODE  "
            sSql += " AND QOH.ST_CODE=MEDSTORE.ST_CODE  "

            ' This parameter follows the QOH-view parameter(s) added above, matching the order of
            ' markers in the text.
            sSql += " AND MEDSTORE.ST_CODE = ?"
            Cmd.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
            ' The item code is upper-cased here and compared against UPPER(IT_CODE) in SQL, so
            ' "abc1" matches an item stored as "Abc1".
            sSql += " AND UPPER(MEDDESC.IT_CODE) = ?"
            Cmd.Parameters.AddWithValue("?", itCode.ToUpper)

            ' When the outlet setting ZeroStock is on, items whose store quantity is null or not
            ' above zero are dropped.
            If GetOutletSettings("", "").ZeroStock = True Then
                sSql += " AND NVL(QOH.ITN_QOH,0) >0  "
            End If

            ' When OutletItemReq is on, only items that already have a PHAMEDDETL row for this
            ' outlet are returned. In central mode that row must also carry the session HoCode,
            ' which adds one more positional parameter.
            If GetOutletSettings("", "").OutletItemReq = True Then
                sSql += " AND MEDDESC.IT_CODE IN ( "
                sSql += " SELECT IT_CODE FROM  PHAMEDDETL  "
                sSql += "     WHERE PHAMEDDETL.OU_CODE = ? "
                Cmd.Parameters.AddWithValue("?", If(Str_OuCode, ""))
                If isCentral = True Then
                    sSql += " AND PHAMEDDETL.PHC_MHCODE = ?"
                    Cmd.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                End If
                sSql += " ) "

            End If


            ' ROWNUM here sits in the WHERE clause, so Oracle applies the 50-row cap as rows are
            ' fetched, before the ORDER BY below sorts them.
            sSql += " AND ROWNUM <= 50"


            sSql += " ORDER BY MEDDESC.ITC_DESC ASC"

            ' The text is assigned only now, after all fragments and parameters have been added;
            ' the markers and the parameter list are final at this point.
            Cmd.CommandText = sSql
            Using dr As Data.OleDb.OleDbDataReader = Cmd.ExecuteReader()
                Dt_Data.Load(dr)
            End Using

            Return Dt_Data
        Catch ex As Exception
            ClsApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing; an empty DataTable means the query ran and matched no
            ' rows.
            Return Nothing
        Finally
            ' The connection and command are disposed on both the success and the failure path.
            Cmd.Dispose()
            Adp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists items stocked at the pharmacy Str_PhCode, found through the outlet that the PHARMACY
    ''' row names. The search is either by exact item code or by a word in the description or alias,
    ''' optionally within a category, and returns at most the first 50 by description.
    ''' </summary>
    Public Function MedStockFromPharmacy(ByVal Str_PhCode As String, ByVal Str_OuCode As String, Optional ByVal MedCat As String = "", Optional ByVal MedWord As String = "", Optional ByVal Mode As String = "", Optional ByVal Clinic As String = "", Optional ByVal ItCode As String = "") As DataTable
        Dim Dt_Data As DataTable = New DataTable
        Dim ClsApp As New AppSettings
        Dim Adp As Data.OleDb.OleDbConnection = New Data.OleDb.OleDbConnection
        Dim Cmd As Data.OleDb.OleDbCommand = New Data.OleDb.OleDbCommand
        Dim isCentral As Boolean
        Dim sSql As String = ""
        Dim _Sett As New IndentOutletSettingsDto
        Try
            Adp.ConnectionString = ClsApp.GetConnectionString()
            Adp.Open()
            Cmd.Connection = Adp

            isCentral = GetHospitalSettings().CentralHospital
            ' The outlet settings are fetched once and reused for the ZeroStock check further
            ' down.
            _Sett = GetOutletSettings("", "")
            sSql = "SELECT"

            sSql += " MEDDESC.ITC_DESC MEDDESC,"
            sSql += " MEDDESC.IT_CODE MEDCODE,"
            sSql += " MEDDESC.ITC_ALIAS MEDALIAS,"
            sSql += " MEDDESC.ITN_LPRATE,"
            sSql += " MEDDESC.TX_CODE,"
            sSql += " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
            sSql += " DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK,"
            sSql += " MEDDESC.ITC_SALTAX,"

            sSql += " MEDDESC.ITN_MRPACK,"
            sSql += " MEDDESC.ITN_MRP,"
            sSql += " TAX.TXC_DESC,"
            sSql += " TAX.TXN_PURPER,"
            sSql += " TAX.TXN_SALPER,"
            sSql += " MEDCATEGORY.MCC_STOCKABLE,"
            sSql += " MEDCATEGORY.MCC_BATCHRQD,"
            sSql += " MEDDESC.ITC_BREAKABLE,"
            sSql += " MEDDESC.ITN_BREAKQTY,"
            sSql += " MEDDESC.MC_CODE,"
            sSql += " MEDCATEGORY.MCC_ALIAS,MEDCATEGORY.MCC_DESC,"
            ' QOH here is the pharmacy outlet's PHAMEDDETL quantity, with null read as 0 and
            ' rounded to 2 decimals.
            sSql += " PHAMEDDETL.OU_CODE,ROUND(NVL(PHAMEDDETL.ITN_QOH,0),2) QOH, "
            sSql += " '' SOQ,UOM.UNC_ALIAS,(ITN_STRIP*ITN_PACK) BOX, "
            sSql += "       NVL(MEDDESC.ITC_ASSESTITEM,'N')  ITC_ASSESTITEM, "

            ' O_QOH is the requesting outlet Str_OuCode's quantity of the same item. This is a
            ' separate correlated lookup from the PHAMEDDETL table joined in FROM.
            sSql += " (SELECT NVL(ITN_QOH,0) FROM  PHAMEDDETL  "
            sSql += "     WHERE PHAMEDDETL.OU_CODE = ? "
            Cmd.Parameters.AddWithValue("?", If(Str_OuCode, ""))
            sSql += "     AND PHAMEDDETL.IT_CODE =MEDDESC.IT_CODE "
            If isCentral = True Then
                sSql += " AND PHAMEDDETL.PHC_MHCODE = ?"
                Cmd.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
            End If
            sSql += " ) O_QOH "

            ' PHAMEDDETL joins to PHARMACY on OU_CODE, so the stock rows come from the outlet
            ' linked to the chosen pharmacy code.
            sSql += " FROM MEDDESC, TAX,  MEDCATEGORY,PHAMEDDETL ,  PHARMACY,UOM "
            sSql += " WHERE TAX.TX_CODE = MEDDESC.TX_CODE "
            sSql += " AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sSql += " AND UOM.UN_CODE=MEDDESC.UN_CODE "
            sSql += " AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
            sSql += " AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            sSql += " AND MEDDESC.IT_CODE=PHAMEDDETL.IT_CODE"
            sSql += " AND PHAMEDDETL.OU_CODE=PHARMACY.OU_CODE"

            sSql += " AND PHARMACY.PH_CODE = ?"
            Cmd.Parameters.AddWithValue("?", If(Str_PhCode, ""))

            ' In central mode the pharmacy stock is limited to the Clinic argument when it has
            ' text, else to the session HoCode.
            If isCentral = True Then
                If Clinic.Trim.Length > 0 Then
                    sSql += " AND PHAMEDDETL.PHC_MHCODE = ?"
                    Cmd.Parameters.AddWithValue("?", Clinic.Trim)
                Else
                    sSql += " AND PHAMEDDETL.PHC_MHCODE = ?"
                    Cmd.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                End If
            End If


            ' A non-blank ItCode wins: the word search is skipped entirely and only the exact
            ' (upper-cased) code is matched.
            If ItCode.Trim.Length > 0 Then
                sSql += " AND UPPER(MEDDESC.IT_CODE) = ?"
                Cmd.Parameters.AddWithValue("?", ItCode.ToUpper)
            Else
                If MedWord.Trim.Length > 0 Then
                    ' Mode chooses the searched column: empty searches the description, any other
                    ' value searches the alias. For example, MedWord "para" becomes a match on
                    ' '%PARA%'.
                    If Mode = "" Then
                        sSql += " AND UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%'"
                        Cmd.Parameters.AddWithValue("?", MedWord.ToUpper)
                    Else
                        sSql += " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%'"
                        Cmd.Parameters.AddWithValue("?", MedWord.ToUpper)
                    End If
                End If

            End If


            ' MedCat is bound as one upper-cased value, so the IN list holds a single category
            ' code.
            If MedCat.Trim.Length > 0 Then
                sSql += " AND MEDDESC.MC_CODE IN (?) "
                Cmd.Parameters.AddWithValue("?", MedCat.ToUpper)
            End If
            ' The zero-stock filter is applied only when an outlet code was passed; with Nothing,
            ' the O_QOH lookup above binds an empty string and this check is skipped.
            If Not IsNothing(Str_OuCode) Then
                If _Sett.ZeroStock = True Then
                    sSql += " AND NVL(PHAMEDDETL.ITN_QOH,0) >0  "
                End If
            End If
            sSql += " ORDER BY MEDDESC.ITC_DESC ASC"
            ' Wrapping the ordered query makes ROWNUM count rows after sorting, so the 50 kept are
            ' the first 50 by description.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"


            Cmd.CommandText = sSql
            Using dr As Data.OleDb.OleDbDataReader = Cmd.ExecuteReader()
                Dt_Data.Load(dr)
            End Using

            Return Dt_Data
        Catch ex As Exception
            ClsApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Adp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns pending, uncancelled and unclosed request headers for outlet OuCode within the date
    ''' range. Only outlets assigned to US_CODE are searched. Type "ST" lists requests to a store
    ''' and "PH" lists requests to a pharmacy.
    ''' </summary>
    Public Function GetStoreReqPendingList(ByVal Type As String, ByVal US_CODE As String, ByVal MhCode As String, ByVal OuCode As String, ByVal FrmDate As DateTime, ByVal ToDate As DateTime, Optional ByVal SelStPhCode As String = "") As DataTable
        Dim ClsApp As New AppSettings
        Dim Adp As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim Dt_list As New DataTable
        Dim sSql As String = "", Str As String = ""
        Try

            Adp.ConnectionString = ClsApp.GetConnectionString()
            Adp.Open()
            sClinicalUser = ClsApp.GetClinicalUser
            Cmd.Connection = Adp
            ' Any Type other than "ST" or "PH" leaves sSql empty; executing an empty command
            ' fails, and the caller gets Nothing.
            If Type = "ST" Then
                ' ROW_NUMBER over a constant partition numbers all rows as one group, here from
                ' the highest SR_NO down.
                sSql = " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY STRMEDMAST.SR_NO DESC) "
                sSql += " SRLNO, STRMEDMAST.SRC_SLNO,  SR_NO,STRMEDMAST.SRC_SLNO, "
                sSql += " TO_CHAR(SRD_DATE,'dd/MM/yyyy') SRD_DATE, "
                sSql += " STRMEDMAST.ST_CODE,INITCAP(STRMEDMAST.SRC_REQUEST) SRC_REQUEST , "
                ' The priority code is turned into text: "L" or null gives "Low", "H" gives
                ' "High", and any other code gives null.
                sSql += " INITCAP(PSTPARAM.PSC_DESC) PSC_DESC,STRMEDMAST.SRC_TYPE,  DECODE(NVL(SRD_PRIORITY,'L'),'L','Low','H','High')  SRD_PRIORITY,    "
                sSql += " INITCAP(OUTLET.OUC_DESC) OUC_DESC,STRMEDMAST.US_CODE, STRMEDMAST.SRC_REQTO,STRMEDMAST.OU_CODE "
                sSql += " FROM STRMEDMAST, PSTPARAM, OUTLET "
                ' Restricts results to outlets assigned to the user for the "IT" module; a null
                ' module on the assignment counts as "IT".
                sSql += " WHERE  STRMEDMAST.OU_CODE IN (SELECT OU_CODE  FROM ASSIGN_OUTLET  WHERE NVL(OUC_CMODULE,'IT')='IT' AND US_CODE = ?  ) "
                Cmd.Parameters.AddWithValue("?", If(US_CODE, ""))
                ' The dates are written into the SQL as invariant dd/MM/yyyy text rather than
                ' bound. The from date starts at 00:00:00 and the to date ends at 23:59:59, so
                ' equal dates cover that whole day.
                sSql += " AND SRD_DATE >= TO_DATE ('" & FrmDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sSql += " AND SRD_DATE <= TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sSql += " AND STRMEDMAST.ST_CODE = PSTPARAM.ST_CODE "
                sSql += " AND STRMEDMAST.OU_CODE = OUTLET.OU_CODE "
                sSql += " AND NVL (STRMEDMAST.SRC_CANCEL, 'N') = 'N' "
                ' A header qualifies only if at least one uncancelled detail line still has
                ' departmental or general authorisation at "N" or "P", with null read as "N".
                sSql += "  AND STRMEDMAST.SRC_SLNO  IN ( "
                sSql += "  SELECT DISTINCT SRC_SLNO FROM STRMEDDETL WHERE "
                sSql += "   (  NVL(STRMEDDETL.SRD_DEPAUTH,'N') IN ('N','P')  OR   NVL(STRMEDDETL.SRD_GENAUTH,'N') IN ('N','P') )"
                ' In central mode the hospital code is bound twice, once for the detail subquery
                ' and once for the header, in that order, between US_CODE and OuCode.
                If GetHospitalSettings().CentralHospital = True Then
                    sSql += "  AND STRMEDDETL.SDC_MHCODE = ?   "
                    Cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                sSql += "  AND NVL(STRMEDDETL.SRC_CANCEL,'N')='N' )  "
                sSql += " AND NVL (STRMEDMAST.SRC_CLOSE, 'N') = 'N'  "
                If GetHospitalSettings().CentralHospital Then
                    sSql += " AND STRMEDMAST.SRC_MHCODE = ? "
                    Cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                ' "S" selects requests addressed to a store. The PH branch uses "P" and otherwise
                ' applies the same pending and authorisation rules.
                sSql += " AND STRMEDMAST.SRC_REQTO = 'S' "
                sSql += " AND    (   NVL(SRD_DEPAUTH,'N') ='N'  OR NVL(SRD_GENAUTH,'N')='N' )  "
                sSql += " AND STRMEDMAST.OU_CODE = ? "
                Cmd.Parameters.AddWithValue("?", If(OuCode, ""))
                ' Requests with a requesting-store code set are left out.
                sSql += " AND STRMEDMAST.SRC_REQSTCODE IS NULL "
                sSql += " ORDER BY TRUNC( STRMEDMAST.SRD_DATE) DESC, SRD_PRIORITY ASC,STRMEDMAST.SRD_DATE DESC"
            ElseIf Type = "PH" Then
                sSql = "  SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY STRMEDMAST.SR_NO ASC) "
                sSql += "  SRLNO, "
                sSql += "  STRMEDMAST.SRC_SLNO, "
                sSql += "  SR_NO, "
                sSql += "  TO_CHAR (SRD_DATE,'dd/MM/yyyy') SRD_DATE, "
                ' The pharmacy code and name are aliased as ST_CODE and PSC_DESC, so both branches
                ' return the same column names.
                sSql += "  STRMEDMAST.SRC_PHACODE ST_CODE, "
                sSql += "  INITCAP(STRMEDMAST.SRC_REQUEST) SRC_REQUEST , "
                sSql += "  INITCAP(PHARMACY.PHC_NAME) PSC_DESC, "
                sSql += "  STRMEDMAST.SRC_TYPE,DECODE(NVL(SRD_PRIORITY,'L'),'L','Low','H','High') SRD_PRIORITY, "
                sSql += "  INITCAP(OUTLET.OUC_DESC) OUC_DESC,STRMEDMAST.US_CODE, STRMEDMAST.SRC_REQTO,STRMEDMAST.OU_CODE "
                sSql += "  FROM STRMEDMAST, PHARMACY, OUTLET "
                sSql += "  WHERE STRMEDMAST.OU_CODE IN (SELECT OU_CODE   FROM ASSIGN_OUTLET WHERE NVL(OUC_CMODULE,'IT')='IT' AND US_CODE = ?  ) "
                Cmd.Parameters.AddWithValue("?", If(US_CODE, ""))
                sSql += "  AND STRMEDMAST.SRC_PHACODE = PHARMACY.PH_CODE "
                sSql += "  AND STRMEDMAST.OU_CODE = OUTLET.OU_CODE "
                sSql += "  AND STRMEDMAST.SRC_SLNO  IN ( "
                sSql += "  SELECT DISTINCT SRC_SLNO FROM STRMEDDETL WHERE "
                sSql += "   (  NVL(STRMEDDETL.SRD_DEPAUTH,'N') IN ('N','P')  OR   NVL(STRMEDDETL.SRD_GENAUTH,'N') IN ('N','P') )"
                If GetHospitalSettings().CentralHospital = True Then
                    sSql += "  AND STRMEDDETL.SDC_MHCODE = ?   "
                    Cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                sSql += "  AND NVL(STRMEDDETL.SRC_CANCEL,'N')='N'   )  "
                sSql += "  AND NVL (STRMEDMAST.SRC_CLOSE, 'N') = 'N' "
                If GetHospitalSettings().CentralHospital Then
                    sSql += "         AND STRMEDMAST.SRC_MHCODE = ? "
                    Cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                sSql += " AND NVL (STRMEDMAST.SRC_CANCEL, 'N') = 'N' "
                sSql += " AND STRMEDMAST.SRC_REQTO = 'P' "
                sSql += " AND    (   NVL(SRD_DEPAUTH,'N') ='N'  OR NVL(SRD_GENAUTH,'N')='N' )  "
                sSql += " AND SRD_DATE >= TO_DATE ('" & FrmDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sSql += " AND SRD_DATE <= TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sSql += " AND STRMEDMAST.OU_CODE = ? "
                Cmd.Parameters.AddWithValue("?", If(OuCode, ""))
                sSql += " AND STRMEDMAST.SRC_REQSTCODE IS NULL "
                sSql += "ORDER BY TRUNC( STRMEDMAST.SRD_DATE) DESC, SRD_PRIORITY ASC,STRMEDMAST.SRD_DATE DESC"
            End If

            ' Results are sorted newest day first, then by SRD_PRIORITY, then newest time within
            ' the day.
            Cmd.CommandText = sSql
            Using dr As Data.OleDb.OleDbDataReader = Cmd.ExecuteReader()
                Dt_list.Load(dr)
            End Using
            ' Closing here is followed by Dispose in Finally, which also covers the failure path.
            Adp.Close()
            Return Dt_list
        Catch ex As Exception
            ClsApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Adp.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns active outlets assigned in the "IT" module, optionally filtered by hospital code,
    ''' assigned user and a search word, sorted by description.
    ''' </summary>
    Public Function GetOutletList(Optional ByVal MhCode As String = "", Optional ByVal UsCode As String = "", Optional ByVal sWord As String = "") As DataTable
        Dim ClsApp As New AppSettings
        Dim Adp As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim sOtherWhere As String = ""
        Dim dt As New System.Data.DataTable
        Try
            Adp.ConnectionString = ClsApp.GetConnectionString()
            Adp.Open()
            sClinicalUser = ClsApp.GetClinicalUser
            Cmd.Connection = Adp

            sSql = " SELECT OUTLET.OU_CODE, OUTLET.OUC_ALIAS, OUTLET.OUC_DESC "
            sSql += "    FROM OUTLET,ASSIGN_OUTLET "
            sSql += "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
            ' The join with ASSIGN_OUTLET yields one row per assignment, so without a UsCode
            ' filter an outlet assigned to several users appears once for each of them.
            sSql += "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
            sSql += "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "

            ' Each filter is added only for non-blank text; passing Nothing instead of the default
            ' empty string makes Trim throw, and the catch returns Nothing.
            If MhCode.Trim.Length > 0 Then
                sSql += "         AND OUC_MHCODE = ? "
                Cmd.Parameters.AddWithValue("?", MhCode)
            End If
            If UsCode.Trim.Length > 0 Then
                sSql += "         AND ASSIGN_OUTLET.US_CODE = ? "
                Cmd.Parameters.AddWithValue("?", UsCode)
            End If
            If sWord.Trim.Length > 0 Then
                ' The word is bound three times because each "?" is a separate positional marker;
                ' "ward" matches '%WARD%' in the upper-cased code, alias or description.
                sSql += "         AND ( UPPER(OUTLET.OU_CODE) LIKE '%' || ? || '%' OR UPPER(OUTLET.OUC_ALIAS) LIKE '%' || ? || '%' OR UPPER(OUTLET.OUC_DESC) LIKE '%' || ? || '%') "
                Cmd.Parameters.AddWithValue("?", sWord.ToUpper)
                Cmd.Parameters.AddWithValue("?", sWord.ToUpper)
                Cmd.Parameters.AddWithValue("?", sWord.ToUpper)
            End If

            ' This ORDER BY starts without a leading space, so it relies on the trailing spaces of
            ' whichever fragment was appended last.
            sSql += "ORDER BY  OUTLET.OUC_DESC  "

            Cmd.CommandText = sSql
            Using dr As Data.OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Adp.Close()
            Return dt
        Catch ex As Exception
            ClsApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Adp.Dispose()
        End Try
    End Function
End Class
