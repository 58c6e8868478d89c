' Reads and writes medicine requisitions, stored as a header row in PATDRGREQMST with item lines
' in PATDRGREQDET, along with the medicine, generic, package, prescription and approval lookups a
' requisition screen draws on. Each data method opens its own OleDb connection from AppSettings
' and builds Oracle SQL by concatenation, passing text values through SqlText. Most methods log
' failures and return Nothing or "False", while the three prescription readers throw a wrapped
' exception instead. Saving goes through SaveMedicineRequestForCommonPackage in one transaction,
' or through SaveMedicineRequestPMR, which first has SaveMultiplePharmacy move lines for other
' pharmacies into new requests.
Imports System.Data.OleDb
Imports System.Linq
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Instances hold no connection between calls; the only instance state is sClinicalUser and the
''' Static retry counters inside the save methods. In VB a Static local in an instance method keeps
''' its value per instance across calls, so retry counts live as long as the object does.
''' </summary>
Public Class IPMedicineRequestDAL
    ''' <summary>
    ''' Holds the value from AppSettings.GetClinicalUser, placed directly in front of table names
    ''' such as ipmedicinepresc and DosageMast. Each method that uses it assigns it again before
    ''' building SQL, so no method relies on an earlier call having set it.
    ''' </summary>
    Dim sClinicalUser As String = ""


    ''' <summary>
    ''' Returns up to 100 active medicines stocked at the outlet of the given pharmacy, with price,
    ''' pack details, stock, loose count and any scheme match. Optional arguments narrow the list by
    ''' search text, generic code, saleable flag and stock level. Returns Nothing on any failure.
    ''' </summary>
    Public Function GetMedicineList(ByVal PharmacyCode As String, Optional SearchVal As String = "", Optional GenCode As String = "", Optional HideNonSaleable As Boolean = False, Optional sZerostock As String = "", Optional ByVal SchemeCode As String = "") As DataTable
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""

        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            ' The whole selection is wrapped as a subquery so that ROWNUM and the stock filters
            ' can be applied to the column aliases stock and loose on the outer level.
            strsql = "   select * from (  SELECT MEDDESC.IT_CODE,"
            strsql += "     MEDDESC.ITC_DESC,"
            ' Price is the highest Itn_Mrp among this outlet's Phamedstock rows for the item; when
            ' no stock row exists, Max returns null and NVL falls back to the MEDDESC price. The
            ' same expression is repeated as Amount.
            strsql += "    Nvl((Select Max(Itn_Mrp) From Phamedstock Where Ou_Code = Phameddetl.Ou_Code And It_Code = Meddesc.It_Code),Meddesc.Itn_Mrp) Itn_Mrp,"
            strsql += "     MEDDESC.mc_code,"
            strsql += "    OUTLET.OU_CODE,"
            strsql += "    MEDGENCOMB.CMC_DOUBLEVERIFICATION,"
            strsql += "      NVL (ITN_STRIP, 1) ITN_STRIP,"
            strsql += "       NVL (meddesc.itn_pack, 1) itn_pack,"
            strsql += "      MEDGENCOMB.cm_code,"
            strsql += "     NVL (meddesc.itc_mrptype, 'N') itc_mrptype,"
            strsql += "   MEDGENCOMB.CMC_DESC,"
            strsql += "    Nvl((Select Max(Itn_Mrp) From Phamedstock Where Ou_Code = Phameddetl.Ou_Code And It_Code = Meddesc.It_Code),Meddesc.Itn_Mrp) As Amount,"
            strsql += " NVL(PHAMEDDETL.itn_qoh ,0) stock,"
            strsql += " nvl(PHAMEDDETL.ITN_LOSSE,0) Loose ,"
            strsql += "  MEDDESC.ITC_ALIAS, MEDDESC.ITC_BREAKABLE,  MEDDESC.ITN_BREAKQTY,Schememedicine.IT_CODE ShemeItemCode   "
            strsql += "     FROM MEDDESC, OUTLET, PHAMEDDETL,MEDGENCOMB,Schememedicine "
            strsql += "    WHERE     OUTLET.OU_CODE = PHAMEDDETL.OU_CODE"
            strsql += "     AND MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE"
            strsql += "      AND MEDDESC.ITC_STATUS = 'Y'"
            strsql += "  AND MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE"
            ' The (+) markers make Schememedicine an outer join, so medicines outside the scheme
            ' still appear. ShemeItemCode is filled only when the item has an active scheme row
            ' for SchemeCode and for the hospital code held in the session under HoCode.
            strsql += " and MEDDESC.it_code=Schememedicine.it_code(+)  AND Schememedicine.SC_STATUS(+)='Y' "
            strsql += "      AND Schememedicine.sc_CODE(+)='" + SqlText(SchemeCode) + "'"
            strsql += "  AND Schememedicine.SCC_MHCODE(+) = '" & SqlText(HttpContext.Current.Session("HoCode")) & "' "
            ' Turns the pharmacy code into its outlet code, so PHAMEDDETL stock rows belong only
            ' to that pharmacy's outlet.
            strsql += "       and PHAMEDDETL.ou_code=(select ou_code from pharmacy where pH_Code='" + SqlText(PharmacyCode) + "')"
            ' One search string is matched as a substring against item code, description and
            ' alias; an empty string adds no condition at all.
            If SearchVal <> "" Then
                strsql += "AND (MEDDESC.IT_CODE LIKE '%" & SqlText(SearchVal) & "%' OR MEDDESC.ITC_DESC LIKE '%" & SqlText(SearchVal) & "%' OR MEDDESC.ITC_ALIAS  LIKE '%" & SqlText(SearchVal) & "%')"
            End If

            If GenCode <> "" Then
                strsql += " AND MEDGENCOMB.CM_CODE='" + SqlText(GenCode) + "'"
            End If
            ' When set, items whose ITC_BLOCK is anything other than 'N' are dropped; a null
            ' ITC_BLOCK counts as 'N' and stays.
            If HideNonSaleable Then
                strsql += " AND NVL(MEDDESC.ITC_BLOCK,'N')='N'"
            End If
            ' The ORDER BY sits inside the subquery so ROWNUM takes the first 100 rows by
            ' description.
            strsql += "  ORDER BY MEDDESC.ITC_DESC )"
            strsql += "  where rownum<=100 "
            ' "B" keeps rows with either full stock or loose units above zero, "Y" keeps rows with
            ' full stock above zero, and any other value adds no stock condition. These tests run
            ' on the outer query, after the 100-row cap.
            If sZerostock = "B" Then
                strsql += " and (stock > 0 or loose > 0) "
            ElseIf sZerostock = "Y" Then
                strsql += " and stock > 0 "
            End If
            ' With search text, rows sort by where the text first appears in the description, then
            ' alphabetically. Searching "PARA": "PARACETAMOL" scores 1 and "XPARA" scores 2; rows
            ' matched only through code or alias score 0 from instr and sort first.
            If SearchVal.Trim <> "" Then
                strsql += "      Order By instr(Itc_Desc,'" & SqlText(SearchVal) & "'),Itc_Desc Asc"
            Else
                strsql += "      Order By Itc_Desc Asc"
            End If

            cmdCommand.CommandText = strsql

            ' DataTable.Load consumes the reader inside Using, so the reader is closed before the
            ' Finally block disposes the command and connection.
            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception
            ' The log line records class, method, message and request URL through SaveTextToFile;
            ' it reads HttpContext.Current.Request, so the method expects to run inside a web
            ' request. Callers detect failure by a Nothing result rather than an exception.
            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in Try as well as after the Catch, so the command and
            ' connection are disposed on both paths.
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Gets the next request number from the database function GEN_MED_REQ_SLNO, given the current
    ''' calendar year and the hospital code. SaveMultiplePharmacy calls this for every new request
    ''' it creates, each time on a separate connection outside the caller's transaction.
    ''' </summary>
    Public Function GetMedRequestNumber(Optional ByVal MhCode As String = "") As String
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Dim intCurrentYear As Integer = Date.Now.Year
        Dim strtype As String
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            ' Selecting from DUAL returns exactly one row, so ExecuteScalar yields the function's
            ' result directly.
            strsql = "SELECT GEN_MED_REQ_SLNO(" + CStr(intCurrentYear) + ",'" & SqlText(MhCode) & "') FROM DUAL"

            cmdCommand.CommandText = strsql
            ' If the function returns null, ToString on DBNull gives an empty string; if
            ' ExecuteScalar returns Nothing the call throws and the Catch returns Nothing.
            strtype = cmdCommand.ExecuteScalar().ToString

            Return strtype

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists the request headers for one IP number that carry a module code, newest first, with
    ''' doctor, pharmacy, user and billing state.
    ''' </summary>
    Public Function GetMedReqMasterDetailsByIpNo(ByVal IpNo As String) As DataTable
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            ' Slno numbers rows by request number descending, while the rows themselves come back
            ' by request date descending, so Slno follows date order only where dates and numbers
            ' rise together.
            strsql = "  SELECT ROW_NUMBER() OVER(ORDER BY DR_SLNO DESC) AS Slno,DRC_BILLPAYMODE AS PaymentMode, "
            strsql += "         DR_SLNO AS ReqNo, PATDRGREQMST.DO_CODE AS DoctorCode,Nvl(Drc_Module,'N')Drc_Module,   "
            strsql += "        (SELECT "
            strsql += "             DOC_NAME "
            strsql += "            FROM DOCTOR "
            strsql += "            WHERE DOCTOR.DO_CODE = PATDRGREQMST.DO_CODE) AS DoctorName ,PH_CODE AS PharmacyCode,"
            strsql += "            (SELECT "
            strsql += "              PHC_NAME"
            strsql += "    FROM PHARMACY   "
            strsql += "             WHERE PHARMACY.PH_CODE = PATDRGREQMST.PH_CODE) AS PharmacyName,to_char( DRD_DATE,'dd/MM/yyyy hh:mi:ss AM' ) RequestDate,DRC_PRIORITY AS Priority,"
            ' billed is 'Y' when the header has a BMC_SLNO and 'N' when it is null; DRC_CANCEL and
            ' DRC_DISCHARGEADVICE default to 'N'.
            strsql += "   NVL(DRC_DISCHARGEADVICE,'N') AS DisAdvice,nvl(DRC_CANCEL,'N') DRC_CANCEL,decode(PATDRGREQMST.BMC_SLNO,null,'N','Y') billed, NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName  "
            strsql += "           FROM PATDRGREQMST,USERS "
            ' Headers with no DRC_MODULE are read as 'N' and excluded. The (+) on USERS keeps
            ' headers whose user row is missing, leaving UserName null.
            strsql += "             WHERE IP_NO = '" & SqlText(IpNo) & "' AND PATDRGREQMST.US_CODE=USERS.US_CODE(+) And Nvl(Drc_Module,'N') <> 'N' ORDER BY DRD_DATE DESC "

            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists the request headers for a patient number and VSC_SLNO pair, newest first, in the same
    ''' shape as GetMedReqMasterDetailsByIpNo plus DRC_MODULE. Returns Nothing on failure.
    ''' </summary>
    Public Function GetMedReqMasterDetailsByPntNoandVscSlNo(ByVal PntNo As String, ByVal vsc_slNo As String, Optional ByVal EntryFrom As String = "") As DataTable
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            strsql = "  SELECT ROW_NUMBER() OVER(ORDER BY DR_SLNO DESC) AS Slno, "
            strsql += "         DR_SLNO AS ReqNo,PATDRGREQMST.DO_CODE AS DoctorCode,   "
            strsql += "        (SELECT "
            strsql += "             DOC_NAME "
            strsql += "            FROM DOCTOR "
            strsql += "            WHERE DOCTOR.DO_CODE = PATDRGREQMST.DO_CODE) AS DoctorName ,PH_CODE AS PharmacyCode,"
            strsql += "            (SELECT "
            strsql += "              PHC_NAME"
            strsql += "    FROM PHARMACY   "
            strsql += "             WHERE PHARMACY.PH_CODE = PATDRGREQMST.PH_CODE) AS PharmacyName,to_char( DRD_DATE,'dd/MM/yyyy hh:mi:ss AM' ) RequestDate,"
            strsql += "     DRC_PRIORITY AS Priority,NVL(DRC_DISCHARGEADVICE,'N') AS DisAdvice,nvl(DRC_CANCEL,'N') DRC_CANCEL,DRC_BILLPAYMODE AS PaymentMode,decode(PATDRGREQMST.BMC_SLNO,null,'N','Y') billed, NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName, "
            strsql += "    DRC_MODULE FROM PATDRGREQMST,USERS "
            strsql += "             WHERE PT_NO = '" & SqlText(PntNo) & "' AND VSC_SLNO = '" & SqlText(vsc_slNo) & "' "
            ' Only "CA" narrows the rows to DRC_MODULE 'CA'; an empty or any other EntryFrom
            ' returns headers from every module.
            If EntryFrom <> "" Then
                If EntryFrom = "CA" Then
                    strsql += "    AND DRC_MODULE='CA'"
                End If
            End If
            ' The tab is only whitespace between AND and the join; the (+) keeps headers whose
            ' user is missing.
            strsql += " AND" & vbTab & "PATDRGREQMST.US_CODE=USERS.US_CODE(+)"
            strsql += "    ORDER BY DRD_DATE DESC"
            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns one row per medicine on the given request, merging the saved line values with the
    ''' item's generic and pack data, and computes a rounded Amount and a Canceled flag. Returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function GetAllDataFromDetails(ByVal ReqNo As String) As DataTable
        Dim dtbl As DataTable = New DataTable()
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""

        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            ' Every output column is a MAX because the two UNION branches yield separate rows per
            ' item and GROUP BY MEDICINECODE folds them into one. Lines of the same request that
            ' share an item code also fold into a single row.
            strsql = "  SELECT   MAX(SlNO) AS SLNO,MAX(ItemSlno)AS ItemSlno,MAX(MedicineCode) AS MedicineCode,MAX(Medicine)AS Medicine,MAX(PharmacyName) as PharmacyName,MAX(PharmacyCode) as PharmacyCode,MAX(UnitAmount) AS UnitAmount, MAX(Breakable) AS Breakable,MAX(Qty) AS Qty, MAX(Loose) AS Loose, MAX(BreakQTY)  AS BreakQTY, MAX(BILLNO) AS BILLNO,MAX(Saved) AS Saved,MAX(Removed) AS Removed,MAX(Edited) AS Edited, MAX(GenericCode) AS GenericCode,MAX(Generic) AS Generic,MAX(saleqty)   as SaleQty, MAX(DRN_CANCELQTY)      AS DRN_CANCELQTY ,"
            strsql += "   MAX(ITNSTRIP) AS STRIP,MAX(ITNPACK) AS PACK,MAX(MRPTYPE) AS MRPTYPE, "
            ' Amount adds a pack-quantity part and a loose part chosen by MRPTYPE. For 'N': saved
            ' Amount plus UnitAmount/BreakQTY*Loose; rate 10, qty 3, loose 2, BreakQTY 10 gives 30
            ' + 2 = 32.00. For 'B': UnitAmount/PACK/STRIP*Qty plus
            ' UnitAmount/PACK/STRIP/BreakQTY*Loose; rate 100, pack 2, strip 5, qty 3, loose 4,
            ' BreakQTY 10 gives 30 + 4 = 34.00. Other types divide by STRIP only.
            strsql += "Round((DECODE(MAX(MRPTYPE),'N',MAX(Amount),'B',(MAX(UnitAmount)/MAX(ITNPACK)/MAX(ITNSTRIP))*MAX(Qty),MAX(UnitAmount)/MAX(ITNSTRIP)*MAX(Qty))) +"
            strsql += " (DECODE(MAX(MRPTYPE),'N',(MAX(UnitAmount)/MAX(BreakQTY))* MAX(Loose),"
            strsql += " 'B',(MAX(UnitAmount)/ MAX(ITNPACK)/MAX(ITNSTRIP)/MAX(BreakQTY))* MAX(Loose),(MAX(UnitAmount)/MAX(ITNSTRIP)/MAX(BreakQTY)) * MAX(Loose))),2) AS  Amount, "
            ' Canceled is 'Y' only when both differences are zero: qty 3 with 3 cancelled and
            ' loose 0 with 0 cancelled gives 'Y'; any remaining quantity or loose units gives 'N'.
            strsql += " Decode((Max(Qty)- Max(Drn_Cancelqty)),0,Decode((Max(Loose)- Max(DRN_CANCELLOOSE)),0,'Y','N'),'N') Canceled,Max(Saleloose) Saleloose,Max(DRN_CANCELLOOSE) DRN_CANCELLOOSE,max(drc_module)drc_module "
            ' The first branch reads the saved lines, with Saved fixed at 1 and Removed and Edited
            ' at 0, and fixes STRIP and PACK at 1 and MRPTYPE at 'N'.
            strsql += "  FROM ( SELECT  DRN_ORDER AS SLNO, NVL( DRN_ORDER,1) AS ItemSlno, IT_CODE AS MedicineCode,    "
            strsql += "        (SELECT "
            strsql += "             ITC_DESC "
            strsql += "            FROM MEDDESC "
            strsql += "            WHERE MEDDESC.IT_CODE = PATDRGREQDET.IT_CODE) AS Medicine,( select PHC_NAME from PHARMACY where ph_code=PATDRGREQMST.ph_code) PharmacyName,PATDRGREQMST.ph_code PharmacyCode,ITN_RATE AS UnitAmount, (SELECT ITC_BREAKABLE  FROM MEDDESC WHERE MEDDESC.IT_CODE = PATDRGREQDET.IT_CODE ) AS  Breakable, "
            ' BILLNO is 'Y' once the header has a BMC_SLNO; BreakQTY falls back to 1 when the item
            ' has none.
            strsql += "        NVL(DRN_QTY,0) AS Qty, NVL(DRN_LOOSE,0) AS Loose, (ITN_RATE * DRN_QTY) AS Amount, (SELECT NVL(ITN_BREAKQTY,1)  FROM MEDDESC WHERE MEDDESC.IT_CODE = PATDRGREQDET.IT_CODE ) AS  BreakQTY, NULL AS GenericCode,NULL  AS Generic,NVL2(PATDRGREQMST.BMC_SLNO,'Y','N') AS BILLNO,1 AS Saved,0 AS Removed,0 AS Edited, nvl(PATDRGREQDET.drn_saleqty,0) as SaleQty, NVL(PATDRGREQDET.DRN_CANCELQTY,0)     AS DRN_CANCELQTY,  "
            strsql += "  1 ITNSTRIP,1 ITNPACK,'N' MRPTYPE,Nvl(DRN_CANCELLOOSE,0) DRN_CANCELLOOSE,Nvl(Patdrgreqdet.Drn_Saleloose,0) As Saleloose,patdrgreqdet.DRC_MODULE  "
            strsql += "           FROM PATDRGREQMST,PATDRGREQDET "
            strsql += "             WHERE (PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO) AND PATDRGREQDET.DR_SLNO = '" + SqlText(ReqNo) + "'  "
            strsql += " UNION "
            ' The second branch supplies each item's generic code and name and its real strip,
            ' pack and MRP type, with zeros and nulls elsewhere so MAX keeps the saved values. It
            ' joins MEDGENCOMB without (+), so items without a generic row add nothing here.
            strsql += "  SELECT NULL AS SLNO,NULL AS ItemSlno,T.IT_CODE AS MedicineCode,NULL AS Medicine,NULL AS PharmacyName,NULL AS PharmacyCode,NULL AS UnitAmount, NULL AS Breakable,0 AS Qty, 0  AS Loose,0 AS Amount, 1 AS BreakQTY,"
            strsql += "          CM_CODE AS GenericCode, CMC_DESC AS Generic,NULL AS BILLNO ,NULL AS Saved,NULL AS Removed,NULL AS Edited,NULL AS SALEQTY, NULL  AS DRN_CANCELQTY, "
            strsql += "    T.ITN_STRIP ITNSTRIP,T.itn_pack ITNPACK,T.itc_mrptype MRPTYPE,Null DRN_CANCELLOOSE,Null As Saleloose,t.drc_module "
            strsql += "        FROM (SELECT MEDDESC.IT_CODE as IT_CODE,"
            strsql += "                MEDDESC.CM_CODE AS gencode, "
            strsql += "  NVL (ITN_STRIP, 1) ITN_STRIP,NVL (meddesc.itn_pack, 1) itn_pack,NVL (meddesc.itc_mrptype, 'N') itc_mrptype,drc_module "
            strsql += "             FROM MEDDESC, PATDRGREQDET"
            strsql += "            WHERE MEDDESC.IT_CODE = PATDRGREQDET.IT_CODE"
            strsql += "             AND DR_SLNO = '" + SqlText(ReqNo) + "' ) T,"
            strsql += "              MEDGENCOMB"
            strsql += "          WHERE MEDGENCOMB.CM_CODE = T.gencode )"
            ' Rows come back by SLNO, the saved DRN_ORDER of the line.
            strsql += "        GROUP BY MEDICINECODE"
            strsql += "           ORDER BY SLNO"

            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dtbl.Load(rdrReader)
            End Using

            Return dtbl

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists active common medicine packages by description, optionally filtered by a substring of
    ''' description or alias. Returns Nothing on failure.
    ''' </summary>
    Public Function GetCommonMedPackage(Optional SearchVal As String = "") As DataTable
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""

        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            strsql = "  SELECT COMMONMEDICINEMAST.CO_CODE, "
            strsql += "         COMMONMEDICINEMAST.COC_DESC,   "
            strsql += "        COMMONMEDICINEMAST.COC_ALIAS "
            strsql += "             FROM COMMONMEDICINEMAST "
            strsql += "             WHERE (COMMONMEDICINEMAST.COC_STATUS = 'Y') "
            ' An empty search adds no condition, giving every active package.
            If SearchVal <> "" Then
                strsql += "       and (COMMONMEDICINEMAST.COC_DESC like '%" & SqlText(SearchVal) & "%'"
                strsql += " or COMMONMEDICINEMAST.COC_ALIAS  like '%" & SqlText(SearchVal) & "%')"
            End If
            strsql += "            ORDER BY COMMONMEDICINEMAST.COC_DESC ASC"

            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the medicines of one common package with quantity, price, pack data and stock
    ''' category flags, shaped like request lines. Returns Nothing on failure.
    ''' </summary>
    Public Function GetAllCommonMedByCode(ByVal MedCode As String) As DataTable
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            ' Slno and ItemSlno carry the same number, taken from the package's Con_Sortorder; for
            ' a single package code this is 1, 2, 3 in sort order.
            strsql = " SELECT ROW_NUMBER () OVER (ORDER BY COMMONMEDICINEDETL.CO_CODE,Con_Sortorder) AS Slno,"
            strsql += " ROW_NUMBER () OVER (ORDER BY COMMONMEDICINEDETL.CO_CODE,Con_Sortorder) AS ItemSlno,"
            strsql += " COMMONMEDICINEDETL.CO_CODE,"
            strsql += " meddesc.itc_breakable,"
            strsql += " meddesc.itn_breakqty,"
            strsql += " medcategory.mcc_stockable,"
            strsql += " medcategory.MCC_BATCHRQD,"
            strsql += " COMMONMEDICINEDETL.IT_CODE AS MedicineCode,"
            strsql += " COMMONMEDICINEDETL.CON_QTY AS Qty,"
            strsql += " meddesc.itc_desc AS Medicine,"
            strsql += " nvl(meddesc.itn_mrp,0) AS UnitAmount,"
            strsql += " medgencomb.cm_code AS GenericCode,"
            strsql += " medgencomb.cmc_desc AS Generic,"
            ' Saved, Removed and Edited start at 0 and BILLNO at 'N', unlike GetAllDataFromDetails
            ' where saved lines come back with Saved 1.
            strsql += " 0 AS Saved,"
            strsql += " 0 AS Removed,"
            strsql += " 0 AS Edited,"
            strsql += "          'N' AS BILLNO,"
            strsql += "      NVL (ITN_STRIP, 1) ITN_STRIP,"
            strsql += "       NVL (meddesc.itn_pack, 1) itn_pack,"
            strsql += "     NVL (meddesc.itc_mrptype, 'N') itc_mrptype,"
            ' Amount is quantity times MRP; a null on either side makes the product null and NVL
            ' turns it into 0.00. Qty 2 at MRP 15.5 gives 31.
            strsql += " NVL ( (COMMONMEDICINEDETL.CON_QTY * meddesc.itn_mrp), 0.00) AS Amount"
            strsql += "   FROM COMMONMEDICINEDETL,"
            strsql += "        meddesc,"
            strsql += "        medcategory,"
            strsql += "        medgencomb"
            ' medcategory is an inner join and itc_status must be 'Y', so items without a category
            ' or inactive items drop out; medgencomb is outer, so items lacking a generic still
            ' appear with null GenericCode.
            strsql += "   WHERE COMMONMEDICINEDETL.it_code = meddesc.it_code"
            strsql += "          AND meddesc.mc_Code = medcategory.mc_Code"
            strsql += "          AND meddesc.itc_status = 'Y'"
            strsql += "          AND MEDDESC.CM_CODE = medgencomb.CM_CODE(+)"
            strsql += "          AND COMMONMEDICINEDETL.CO_CODE = '" + SqlText(MedCode) + "'"

            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Writes a request header and its lines in one transaction, driven by the IsSaved, IsEdited
    ''' and IsRemoved flags on each DTO, and returns the request number used. On failure it returns
    ''' the string "False", which callers must compare against.
    ''' </summary>
    Public Function SaveMedicineRequestForCommonPackage(ByVal IpMedReqMast As IPMedicineRequestDto, _
                                                        ByVal IpMedReqDetList As List(Of IPMedicineRequestDto), Optional ByVal EntryFrom As String = "", Optional bReSave As Boolean = False) As String
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim trnTransaction As OleDb.OleDbTransaction
        ' Counts retries across the recursive calls below; as a Static local it survives between
        ' calls on this instance.
        Static intReTryCounter As Integer
        Dim strsql As String = ""
        Try
            ' A fresh call, with bReSave False, starts the count at 0; recursive retries pass True
            ' and keep the running count.
            If Not bReSave Then intReTryCounter = 0


            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            ' Every statement below runs on this transaction, so a failure before Commit leaves
            ' neither header nor lines written.
            trnTransaction = conConnection.BeginTransaction
            cmdCommand.Transaction = trnTransaction

            With IpMedReqMast
                ' A header not yet saved is inserted with sysdate as request date and an empty
                ' DRC_CANCEL.
                If Not .IsSaved Then
                    strsql = "INSERT INTO PATDRGREQMST( "
                    strsql += " PT_NO,DO_CODE,DRD_DATE,PH_CODE,IP_NO,DR_SLNO,DRC_CANCEL,OU_CODE,US_CODE,DRC_PRIORITY, "
                    strsql += " DRC_DISCHARGEADVICE,CO_CODE,DRC_MHCODE,DRC_NURSEREMARKS,DRC_BILLPAYMODE "
                    ' VSC_SLNO is added to both the column list and the values only for "CA", so
                    ' the column and value counts stay matched.
                    If EntryFrom = "CA" Then
                        strsql += ",VSC_SLNO"
                    End If
                    strsql += ",DRC_MODULE) "
                    strsql += " VALUES ('" & SqlText(.PatientNo) & "','" & SqlText(.DoCode) & "',sysdate,'" & SqlText(.PhCode) & "', '" & SqlText(.IPNo) & "' ,"
                    strsql += " '" & SqlText(.ReqNo) & "','','" & SqlText(.OUCode) & "','" & SqlText(.UserCode) & "','" & SqlText(.PriorityStat) & "','" & SqlText(.DisReqStat) & "','" & SqlText(.CO_Code) & "','" & SqlText(.MultiHospitalCode) & "','" & SqlText(.MedRemarks) & "','" & SqlText(.paymentMode) & "' "
                    If EntryFrom = "CA" Then
                        strsql += " ,'" & SqlText(.VSC_SLNO) & "'"
                    End If
                    ' DRC_MODULE is 'CA' for casualty billing, 'TH' for theatre and 'NS' for
                    ' anything else, including an empty EntryFrom.
                    If EntryFrom = "CA" Then ' IN CASUALTY'S BILLING FORM
                        strsql += ", 'CA'"
                    ElseIf EntryFrom = "TH" Then 'IN IP THEATRE
                        strsql += ", 'TH'"
                    Else 'IN IP NURSESTATION
                        strsql += ", 'NS'"
                    End If
                    strsql += ")"

                    cmdCommand.CommandText = strsql
                    cmdCommand.ExecuteNonQuery()
                End If

                ' Edits first write an APPLOG row with action 'M', using the outlet description
                ' for both the before and after values, then overwrite the header and reset
                ' DRD_DATE to sysdate.
                If .IsEdited Then
                    strsql = "INSERT  INTO APPLOG ( "
                    strsql += " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO, "
                    strsql += " US_CODE,APC_REASON,CREATED_US_CODE ) "
                    strsql += " VALUES ('NS',sysdate,'" & SqlText(IpMedReqMast.ReqNo) & "', sysdate ,"
                    strsql += " 'MEDICINE REQUISITION',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(.OUCode) & "'),'M',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(.OUCode) & "'),'" & SqlText(.PatientNo) & "','" & SqlText(.UserCode) & "','','" & SqlText(.UserCode) & "')"

                    cmdCommand.CommandText = strsql
                    cmdCommand.ExecuteNonQuery()
                    strsql = "UPDATE PATDRGREQMST SET DO_CODE='" & SqlText(.DoCode) & "',DRD_DATE=SYSDATE,PH_CODE='" & SqlText(.PhCode) & _
                               "',IP_NO='" & SqlText(.IPNo) & "',OU_CODE='" & SqlText(.OUCode) & "',DRC_PRIORITY='" & SqlText(.PriorityStat) & _
                               "',DRC_DISCHARGEADVICE='" & SqlText(.DisReqStat) & "',CO_CODE='" & SqlText(.CO_Code) & "',DRC_NURSEREMARKS='" & _
                               SqlText(.MedRemarks) & "',DRC_BILLPAYMODE='" & SqlText(.paymentMode) & "' WHERE DR_SLNO='" & SqlText(IpMedReqMast.ReqNo) & "'"

                    cmdCommand.CommandText = strsql
                    cmdCommand.ExecuteNonQuery()
                End If

                ' Removing the header only logs an APPLOG row with action 'C' here; the cancel
                ' mark on the header is set in the line loop below.
                If .IsRemoved Then
                    strsql = "INSERT  INTO APPLOG ( "
                    strsql += " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO, "
                    strsql += " US_CODE,APC_REASON,CREATED_US_CODE ) "
                    strsql += " VALUES ('NS',sysdate,'" & SqlText(IpMedReqMast.ReqNo) & "', sysdate ,"
                    strsql += " 'MEDICINE REQUISITION',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(.OUCode) & "'),'C',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(.OUCode) & "'),'" & SqlText(.PatientNo) & "','" & SqlText(.UserCode) & "','','" & SqlText(.UserCode) & "')"

                    cmdCommand.CommandText = strsql
                    cmdCommand.ExecuteNonQuery()
                End If

            End With

            ' Lines are written in list order, each under IpMedReqMast.ReqNo, so a retry with a
            ' new number moves every line with it.
            For Each Ipreqdt As IPMedicineRequestDto In IpMedReqDetList
                With Ipreqdt

                    ' New lines are inserted with SaveOrder as DRN_ORDER; Qty, Loose and
                    ' UnitAmount go in as unquoted numbers.
                    If Not .IsSaved Then
                        strsql = "INSERT INTO PATDRGREQDET( "
                        strsql += " IT_CODE,DRN_QTY,DRN_LOOSE,DR_SLNO,ITN_RATE,DRN_ORDER,DDC_MHCODE )"
                        strsql += " VALUES ('" & SqlText(.MedicineCode) & "'," & .Qty & "," & .Loose & _
                                  ", '" & SqlText(IpMedReqMast.ReqNo) & "'," & .UnitAmount & ","

                        strsql += " " & .SaveOrder & ",'" & SqlText(.MultiHospitalCode) & "')"

                        cmdCommand.CommandText = strsql
                        cmdCommand.ExecuteNonQuery()
                    End If

                    ' Edited lines are found by item code within the request, so two lines with
                    ' the same item on one request are both updated.
                    If .IsEdited Then
                        strsql = "UPDATE  PATDRGREQDET SET "
                        strsql += " IT_CODE='" & SqlText(.MedicineCode) & "',DRN_QTY='" & .Qty & "',DRN_LOOSE='" & .Loose & "',ITN_RATE=" & .UnitAmount & ",DRN_ORDER='" & .SaveOrder & "' "
                        strsql += " WHERE IT_CODE='" & SqlText(.MedicineCode) & "' AND DR_SLNO='" & SqlText(IpMedReqMast.ReqNo) & "'"

                        cmdCommand.CommandText = strsql
                        cmdCommand.ExecuteNonQuery()
                    End If
                    ' A removed line cancels the whole header with its CancelReason, quotes
                    ' doubled by hand, rather than deleting the line.
                    If .IsRemoved Then
                        strsql = ""
                        strsql = "UPDATE  PATDRGREQMST  SET DRC_CANCEL='C', DRC_CANCELREASON = '" + .CancelReason.Replace("'", "''") + "' "
                        strsql += " WHERE DR_SLNO='" & SqlText(IpMedReqMast.ReqNo) & "'"

                        cmdCommand.CommandText = strsql
                        cmdCommand.ExecuteNonQuery()
                    End If

                End With
            Next

            ' The request number is returned only after Commit succeeds.
            trnTransaction.Commit()
            conConnection.Close()
            Return IpMedReqMast.ReqNo

        Catch ex As Exception
            ' Only exceptions whose message contains "PR_PATDRGREQMAST" after its first character
            ' take the retry path; any other failure goes to the general handling below.
            If ex.Message.IndexOf("PR_PATDRGREQMAST") > 0 Then
                If trnTransaction IsNot Nothing Then trnTransaction.Rollback()
                ' The count is tested before it is raised, so retries happen while it is 0 through
                ' 10, eleven in all, before "False" is returned.
                If intReTryCounter <= 10 Then
                    ' The number keeps its first two characters and adds 1 to the rest, padded to
                    ' 8 digits: "XY00000123" becomes "XY00000124".
                    IpMedReqMast.ReqNo = IpMedReqMast.ReqNo.Substring(0, 2) + (Val(IpMedReqMast.ReqNo.Substring(2)) + 1).ToString.PadLeft(8, "0")
                    _AppSetting.SaveTextToFile("IPMedicineRequestDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + _
                                               ", Retry with new number " + IpMedReqMast.ReqNo, Nothing, "", "")
                    intReTryCounter = intReTryCounter + 1
                    ' The recursive call opens its own connection and transaction; this call's
                    ' Finally disposes the old ones after it returns.
                    Return SaveMedicineRequestForCommonPackage(IpMedReqMast, IpMedReqDetList, EntryFrom, True)
                Else
                    _AppSetting.SaveTextToFile("IPMedicineRequestDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + _
                                               ", Retried 10 times and stop Saving", Nothing, "", "")

                    Return "False"
                End If
            End If
            ' Other failures are logged and rolled back, and the caller gets "False".
            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            If trnTransaction IsNot Nothing Then trnTransaction.Rollback()
            Return "False"


        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns all columns of the IPMEDICINEPRESC rows for one OPN_KEY and patient number, each
    ''' with its doctor's name. Returns Nothing on failure.
    ''' </summary>
    Public Function GetIPMedicineRequest(ByVal opnkey As String, ByVal PatientNo As String) As DataTable
        ' ******** code content with IPMEDICINEPRESC sending to Medicine requisition detail ************

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim dt_IpMedicineRequest As DataTable = New DataTable()
        Dim _SqlString As String = ""

        Try
            ' The clinical user prefix is fetched before the connection opens and is joined into
            ' the FROM clause ahead of IPMEDICINEPRESC.
            sClinicalUser = _AppSetting.GetClinicalUser()

            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            _SqlString = "SELECT A.*,B.DOC_NAME"
            _SqlString += " FROM " + sClinicalUser + " IPMEDICINEPRESC A ,DOCTOR B "
            _SqlString += " WHERE A.OPN_KEY='" & SqlText(opnkey) & "' AND A.PT_NO='" & SqlText(PatientNo) & "'"
            _SqlString += " AND A.DO_CODE=B.DO_CODE"

            cmdCommand.CommandText = _SqlString

            Using rdrReader = cmdCommand.ExecuteReader
                dt_IpMedicineRequest.Load(rdrReader)
            End Using

            ' On success the connection is closed here; the command and connection are disposed
            ' only in the Catch.
            conConnection.Close()


            Return dt_IpMedicineRequest

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            cmdCommand.Dispose()
            conConnection.Dispose()
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads prescriptions for one OPN_KEY, or for one VSC_SLNO when ipno is given, into a
    ''' string-column table for a grid, with fresh row numbers and Billed and Cancelled flags taken
    ''' from matching 'PI' request lines. Throws a wrapped exception on failure instead of returning
    ''' Nothing.
    ''' </summary>
    Public Function LoadIPPrescription(ByVal OpnKey As String, Optional ByVal ipno As String = "", Optional ByVal LoadEvHistory As Boolean = False) As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim sqlDataCon As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim sqlcmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dtPrescription As DataTable = New DataTable()
        Dim dtReturn As DataTable = New DataTable()
        Dim intMaxItemSlno As Integer = 0
        Dim strsql As String = ""

        Try

            sqlDataCon.ConnectionString = _AppSetting.GetConnectionString
            sqlDataCon.Open()
            ' Needed before the SQL is built, because it prefixes ipmedicinepresc and DosageMast.
            sClinicalUser = _AppSetting.GetClinicalUser()

            sqlcmdCommand.Connection = sqlDataCon

            strsql = "         select A.VSN_ORDER Slno,"
            ' FullMedicineName joins generic and brand as "Generic (Brand)"; in Oracle, || treats
            ' null as empty, so a missing brand leaves "Generic ()".
            strsql += "     A.VSC_SLNO,  A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FullMedicineName,"
            strsql += "         A.VSC_MEDICINE GenericName, A.PH_CODE,"
            strsql += "         NVL (A.ONLINEYESNO, 'N') SendRequest,"
            strsql += "        A.CM_CODE GenericCode,"
            strsql += "        A.BRAND_NAME MedicineName,   A.VSN_QTY Dosage, A.DS_CODE FrequencyCode,"
            strsql += "    NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency,"
            strsql += "          A.mr_code RouteCode,"
            strsql += "        A.REMARKS Remarks,"
            strsql += "         D.MR_DESC Route,"
            strsql += " A.VSC_STRENGTH Strength, "
            strsql += "        A.VSN_DAYS Period,"
            strsql += "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
            ' PeriodTypeDesc maps H, D, W, M, Y and T to words and anything else, including null,
            ' to 'Days'.
            strsql += "         DECODE (A.PERIOD_TYPE, "
            strsql += "                 'H', 'Hours', "
            strsql += "                 'D', 'Days', "
            strsql += "                 'W', 'Weeks', "
            strsql += "                 'M', 'Months', "
            strsql += "                 'Y', 'Years', "
            strsql += "                 'T', 'To be continued', "
            strsql += "                 'Days') "
            strsql += "            PeriodTypeDesc, "
            strsql += "        A.VSN_NUMBER Total_Qty,"
            strsql += "             B.QTY DosageQty,"
            strsql += "         A.IPN_MULTIDOSQTY multidosageqty, "
            strsql += "         decode(nvl(A.IPC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            strsql += "         A.IPC_MULTIDOSAGE MultiDosage, "
            strsql += "        A.IT_CODE ItemCode,A.vsd_date reqdate,A.ADV_STATUS,"
            strsql += "  initcap(G.DOC_NAME) docname,initcap(NVL(H.USC_REALNAME,H.USC_NAME)) username,nvl(A.IMC_STATUS,'Y') IMC_STATUS "
            strsql += " from " + sClinicalUser + "ipmedicinepresc A," + sClinicalUser + "DosageMast B, "
            strsql += " MedRoute D, "
            strsql += " meddesc E"
            ' With LoadEvHistory, patdrugschmast is joined on date, item code and VSC_SLNO to
            ' IP_NO, so only prescriptions with a matching schedule row are returned.
            If LoadEvHistory Then
                strsql += " ,patdrugschmast F "
            End If
            strsql += " ,doctor G,Users H"

            ' Dosage and route are outer joins, so prescriptions without a frequency or route code
            ' still load; meddesc, doctor and Users are inner joins and must match.
            strsql += "  WHERE  A.DS_CODE=B.DS_CODE(+)" 'modified from inner to outer join
            strsql += "  AND A.MR_CODE = D.MR_CODE(+)" 'Changed from Inner to Outer Join
            strsql += "  AND A.IT_CODE = E.IT_CODE"
            If LoadEvHistory Then
                strsql += "  and A.vsd_date=F.pdd_date  "
                strsql += "  and A.it_code=F.it_code"
                strsql += " AND A.VSC_SLNO=F.IP_NO"
            End If

            ' A non-empty ipno selects by VSC_SLNO and OpnKey is then ignored; otherwise OpnKey
            ' selects.
            If ipno <> "" Then

                strsql += "          AND A.vsc_slno='" & SqlText(ipno) & "' "

            Else
                strsql += "          AND A.OPN_KEY='" & SqlText(OpnKey) & "' "
            End If
            strsql += "  and A.do_code=G.do_code and A.us_code=H.us_code"

            strsql += "  order by A.vsd_date desc"


            sqlcmdCommand.CommandText = strsql

            Using sqlDataRdr As OleDbDataReader = sqlcmdCommand.ExecuteReader
                dtPrescription.Load(sqlDataRdr)
            End Using

            ' Columns are added without types, so every value is held as a string.
            dtReturn.Columns.Add("Slno")
            dtReturn.Columns.Add("GenericName")
            dtReturn.Columns.Add("GenericCode")
            dtReturn.Columns.Add("MedicineName")
            dtReturn.Columns.Add("ItemCode")
            dtReturn.Columns.Add("Dosage")
            dtReturn.Columns.Add("Frequency")
            dtReturn.Columns.Add("FrequencyCode")
            dtReturn.Columns.Add("Route")
            dtReturn.Columns.Add("RouteCode")
            dtReturn.Columns.Add("Remarks")
            dtReturn.Columns.Add("Period")
            dtReturn.Columns.Add("PeriodType")
            dtReturn.Columns.Add("PeriodTypeDesc")
            dtReturn.Columns.Add("Total_Qty")
            dtReturn.Columns.Add("Billed")
            dtReturn.Columns.Add("Cancelled")
            dtReturn.Columns.Add("VSC_SLNO")
            dtReturn.Columns.Add("DosageQty")
            dtReturn.Columns.Add("FullMedicineName")
            dtReturn.Columns.Add("Saved")
            dtReturn.Columns.Add("Removed")
            dtReturn.Columns.Add("SendRequest")
            dtReturn.Columns.Add("ErxrefNo")
            dtReturn.Columns.Add("ReqDate")
            dtReturn.Columns.Add("ADV_STATUS")
            dtReturn.Columns.Add("multidosageqty")
            dtReturn.Columns.Add("MultipleFreq")
            dtReturn.Columns.Add("MultiDosage")
            dtReturn.Columns.Add("Strength")
            dtReturn.Columns.Add("DocName")
            dtReturn.Columns.Add("UserName")
            dtReturn.Columns.Add("IMC_STATUS")

            Dim drowResult As DataRow
            Dim drowReturn As DataRow
            ' The first reader is already closed by its Using block, so the same command and
            ' connection can run one lookup per row inside this loop.
            For Each drowResult In dtPrescription.Rows

                drowReturn = dtReturn.NewRow
                ' Slno is renumbered 1, 2, 3 in the query's newest-first order; the original
                ' VSN_ORDER stays in drowResult("Slno") for the lookup below.
                intMaxItemSlno = intMaxItemSlno + 1
                drowReturn("Slno") = intMaxItemSlno


                drowReturn("GenericName") = drowResult("GenericName")
                drowReturn("GenericCode") = drowResult("GenericCode")
                drowReturn("MedicineName") = drowResult("MedicineName")
                drowReturn("ItemCode") = drowResult("ItemCode")


                ' A null dosage becomes an empty string; otherwise Val keeps the leading number,
                ' so "2.5 ml" becomes 2.5 and text with no leading digits becomes 0.
                If IsDBNull(drowResult("Dosage")) Then
                    drowReturn("Dosage") = ""
                Else
                    drowReturn("Dosage") = Val(drowResult("Dosage"))
                End If

                drowReturn("Frequency") = drowResult("Frequency")
                drowReturn("FrequencyCode") = drowResult("FrequencyCode")
                drowReturn("Route") = drowResult("Route")
                drowReturn("RouteCode") = drowResult("RouteCode")
                drowReturn("Remarks") = drowResult("Remarks")
                drowReturn("Period") = drowResult("Period")
                drowReturn("Total_Qty") = drowResult("Total_Qty")
                drowReturn("PeriodType") = drowResult("PeriodType") 'added this line for including perioytype and perioddesc in query
                drowReturn("PeriodTypeDesc") = drowResult("PeriodTypeDesc") 'added this line for including perioytype and perioddesc in query
                drowReturn("VSC_SLNO") = drowResult("VSC_SLNO")
                drowReturn("DosageQty") = drowResult("DosageQty")
                drowReturn("FullMedicineName") = drowResult("FullMedicineName")

                drowReturn("SendRequest") = drowResult("SendRequest")
                drowReturn("ReqDate") = drowResult("ReqDate")
                drowReturn("ADV_STATUS") = drowResult("ADV_STATUS")

                ' Finds the request line raised from this prescription: same VSC_SLNO, DRN_ORDER
                ' equal to the prescription's VSN_ORDER, and module 'PI'. Only the first returned
                ' row is read.
                strsql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                strsql += " where A.DR_SLNO=B.DR_SLNO and A.VSC_SLNO ='" & SqlText(drowResult("VSC_SLNO")) & "' and B.DRN_ORDER=" & drowResult("Slno") & "  AND A.DRC_MODULE='PI'"
                sqlcmdCommand.CommandText = strsql
                Using sqlDataRdr As OleDbDataReader = sqlcmdCommand.ExecuteReader
                    If sqlDataRdr.HasRows Then
                        sqlDataRdr.Read()
                        ' Billed is 1 when sold quantity is above 0 and Cancelled is 1 when
                        ' cancelled quantity is above 0; with no matching line both are 0.
                        If sqlDataRdr.GetValue(1) > 0 Then
                            drowReturn("Billed") = 1
                        Else
                            drowReturn("Billed") = 0
                        End If

                        If sqlDataRdr.GetValue(2) > 0 Then
                            drowReturn("Cancelled") = 1
                        Else
                            drowReturn("Cancelled") = 0
                        End If
                    Else
                        drowReturn("Billed") = 0
                        drowReturn("Cancelled") = 0
                    End If
                End Using



                ' Loaded rows are flagged as saved and not removed.
                drowReturn("Saved") = 1
                drowReturn("Removed") = 0

                drowReturn("multidosageqty") = drowResult("multidosageqty")
                drowReturn("MultipleFreq") = drowResult("MultipleFreq")
                drowReturn("MultiDosage") = drowResult("MultiDosage")

                drowReturn("ADV_STATUS") = drowResult("ADV_STATUS")
                drowReturn("DocName") = drowResult("DocName")
                drowReturn("UserName") = drowResult("UserName")
                drowReturn("IMC_STATUS") = drowResult("IMC_STATUS")
                dtReturn.Rows.Add(drowReturn)

            Next

            sqlDataCon.Close()
            Return dtReturn

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                    " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike most methods here, failure is logged and then rethrown wrapped, so callers
            ' must catch it.
            Throw New Exception("Failed to Load IPPrescriptions", ex)

        Finally
            sqlcmdCommand.Dispose()
            sqlDataCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns prescriptions for one OPN_KEY, or one VSC_SLNO when ipno is given, with consult
    ''' advice, unit alias and prescription type, as the raw query result. Rows with IMC_STATUS
    ''' other than 'Y' are hidden when the hospital's clinical parameter says so. Throws a wrapped
    ''' exception on failure.
    ''' </summary>
    Public Function GetMedicineRequestDisplay(ByVal OpnKey As String, Optional ByVal ipno As String = "", Optional ByVal LoadEvHistory As Boolean = False) As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim sqlDataCon As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim sqlcmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dtPrescription As DataTable = New DataTable()
        Dim dtReturn As DataTable = New DataTable()
        Dim intMaxItemSlno As Integer = 0
        Dim Showdeleted As String
        Dim strsql As String = ""
        Showdeleted = ""
        Try
            sqlDataCon.ConnectionString = _AppSetting.GetConnectionString
            sqlDataCon.Open()
            sClinicalUser = _AppSetting.GetClinicalUser()


            sqlcmdCommand.Connection = sqlDataCon

            ' Reads the show-deleted setting for the hospital code held in the session under
            ' HoCode.
            strsql = "Select nvl(CPC_SHOWDELETEDMEDIPPRESC,'N') CPC_SHOWDELETEDMEDIPPRESC from " & sClinicalUser + "clinicalparam where MH_CODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"

            sqlcmdCommand.CommandText = strsql
            ' Concatenating with "" turns a missing row into an empty string; an empty value is
            ' not "N", so the status filter below is then skipped and inactive rows show.
            Showdeleted = sqlcmdCommand.ExecuteScalar & ""

            strsql = "         select A.VSN_ORDER Slno,"
            strsql += "     A.OPN_Key as OpnKey,"
            strsql += "     A.VSC_SLNO,  A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FullMedicineName,"
            strsql += "         A.VSC_MEDICINE GenericName, A.PH_CODE,"
            strsql += "         NVL (A.ONLINEYESNO, 'N') SendRequest,"
            strsql += "        A.CM_CODE GenericCode,"
            strsql += "        A.BRAND_NAME MedicineName,   A.VSN_QTY Dosage, A.DS_CODE FrequencyCode,"
            strsql += "    NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency,"
            strsql += "          A.mr_code RouteCode,"
            strsql += "        A.REMARKS Remarks,"
            strsql += "         D.MR_DESC Route,"
            strsql += " A.VSC_STRENGTH Strength, "
            strsql += " u.unc_alias, "
            strsql += "        A.VSN_DAYS Period,"
            strsql += "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
            strsql += "         DECODE (A.PERIOD_TYPE, "
            strsql += "                 'H', 'Hours', "
            strsql += "                 'D', 'Days', "
            strsql += "                 'W', 'Weeks', "
            strsql += "                 'M', 'Months', "
            strsql += "                 'Y', 'Years', "
            strsql += "                 'T', 'To be continued', "
            strsql += "                 'Days') "
            strsql += "            PeriodTypeDesc, "
            strsql += "        A.VSN_NUMBER Total_Qty,"
            strsql += "             B.QTY DosageQty,"
            strsql += "         A.IPN_MULTIDOSQTY multidosageqty, "
            strsql += "         decode(nvl(A.IPC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            strsql += "         A.IPC_MULTIDOSAGE MultiDosage, "
            strsql += "        A.IT_CODE ItemCode,A.vsd_date reqdate,A.ADV_STATUS,"
            ' PrescType defaults to 'IP-Pres' and IMC_STATUS to 'Y' when null.
            strsql += " initcap(G.DOC_NAME) docname,initcap(NVL(H.USC_REALNAME,H.USC_NAME)) username, ippatientconsult.ADVICE,nvl(IMC_STATUS,'Y') IMC_STATUS,nvl(A.IMC_PRESCTYPE,'IP-Pres') PrescType "
            strsql += " from " + sClinicalUser + "ipmedicinepresc A," & sClinicalUser & "ippatientconsult,"

            strsql += "" + sClinicalUser + "DosageMast B, "
            strsql += " MedRoute D, "
            strsql += " meddesc E"
            If LoadEvHistory Then
                strsql += " ,patdrugschmast F "
            End If
            strsql += " ,doctor G,Users H,Uom u "

            strsql += "  WHERE  A.DS_CODE=B.DS_CODE(+)" 'modified from inner to outer join
            strsql += "  AND A.MR_CODE = D.MR_CODE(+)" 'Changed from Inner to Outer Join
            ' meddesc is an outer join here, unlike in LoadIPPrescription, so rows without an item
            ' code still appear; ippatientconsult must match on opn_key.
            strsql += "  AND A.IT_CODE = E.IT_CODE(+)"
            strsql += " AND A.opn_key =ippatientconsult.opn_key "
            If LoadEvHistory Then
                strsql += "  and A.vsd_date=F.pdd_date  "
                ' The schedule match compares the item code, or emn_code when the item code is
                ' null, on both sides.
                strsql += "  AND nvl(A.it_code,A.emn_code)  =nvl(F.it_code,F.emn_code)"
                strsql += " AND A.VSC_SLNO=F.IP_NO"
            End If
            If ipno <> "" Then

                strsql += "          AND A.vsc_slno='" & SqlText(ipno) & "' "

            Else
                strsql += "          AND A.OPN_KEY='" & SqlText(OpnKey) & "' "
            End If
            ' Only "N" hides rows whose IMC_STATUS is not 'Y'; a null status counts as 'Y'.
            If Showdeleted = "N" Then
                strsql += " AND nvl(A.IMC_STATUS,'Y')='Y' "
            End If

            ' Doctor, user and unit are inner joins, so a prescription without a unit code or
            ' matching unit is left out.
            strsql += "  and A.do_code=G.do_code and A.us_code=H.us_code and a.Un_Code = u.un_code "

            strsql += "  order by A.vsd_date desc"

            sqlcmdCommand.CommandText = strsql

            Using sqlDataRdr As OleDbDataReader = sqlcmdCommand.ExecuteReader
                dtPrescription.Load(sqlDataRdr)
            End Using
            sqlDataCon.Close()
            ' No post-processing or renumbering happens here; Slno is the stored VSN_ORDER.
            Return dtPrescription
        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                    " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load GetMedicineRequestDisplay", ex)

        Finally
            sqlcmdCommand.Dispose()
            sqlDataCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads one OPN_KEY's rows from ipmedicine_approval into a grid table with fresh row numbers,
    ''' the original order in ItemSlno, a TotalValue column and Billed and Cancelled flags. Throws a
    ''' wrapped exception on failure.
    ''' </summary>
    Public Function GetIpApprovedPrescriptions(ByVal opnkey As String) As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()

        Dim dt_MedicinePre As DataTable = New DataTable()
        Dim dt_MedicinePre_new As DataTable = New DataTable()
        Dim _SqlString As String = ""
        Dim intMaxItemSlno As Integer = 0
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            sClinicalUser = _AppSetting.GetClinicalUser()

            cmdCommand.Connection = conConnection

            _SqlString = "  SELECT A.VSN_ORDER Slno,"
            _SqlString += "     A.VSC_MEDICINE GenericName,"
            _SqlString += "   A.CM_CODE GenericCode,"
            _SqlString += "    A.BRAND_NAME MedicineName,"
            _SqlString += "   A.IT_CODE ItemCode,"
            _SqlString += "    A.VSN_QTY Dosage,"
            _SqlString += "   NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency,"
            _SqlString += "    A.DS_CODE FrequencyCode,"
            _SqlString += "    D.MR_DESC Route,"
            _SqlString += "    A.mr_code RouteCode,"
            _SqlString += "    A.REMARKS Remarks,"
            _SqlString += "     A.VSN_DAYS Period,"
            _SqlString += "      A.VSN_NUMBER Total_Qty,"
            _SqlString += "    0 Billed,"
            _SqlString += "     A.VSC_SLNO,"
            _SqlString += "       E.ITC_DRGCODE MedicineDrugCode,"
            _SqlString += "       D.ROA_CODE ROA_CODE,"
            _SqlString += "      B.QTY DosageQty,"
            _SqlString += "      A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FullMedicineName,"
            ' MRP and Billed are selected as the constant 0; Billed is replaced below from the
            ' request lines.
            _SqlString += "     0 MRP,"
            _SqlString += "     A.PH_CODE,"
            _SqlString += "    NVL (A.ONLINEYESNO, 'N') SendRequest,"
            _SqlString += "    NVL (A.NEWOREDIT_ITEM,'P') NEWOREDIT_ITEM,A.Do_CODE,A.EDT_DATE,A.APPROVE,A.ADV_STATUS "
            _SqlString += "    FROM " + sClinicalUser + "ipmedicine_approval A,"
            _SqlString += "          " + sClinicalUser + "DosageMast B,"
            _SqlString += "        MedRoute D,"
            _SqlString += "           meddesc E"
            _SqlString += "    WHERE     A.opn_key = '" & SqlText(opnkey) & "'"
            ' All joins carry (+), so approval rows load even without matching items, dosage or
            ' route.
            _SqlString += "          AND A.CM_CODE = E.CM_CODE(+)"
            _SqlString += "         AND A.IT_CODE = E.IT_CODE(+)"
            _SqlString += "        AND A.DS_CODE = B.DS_CODE(+)"
            _SqlString += "    AND A.MR_CODE = D.MR_CODE(+)"
            _SqlString += "   ORDER BY A.VSN_ORDER"


            cmdCommand.CommandText = _SqlString

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dt_MedicinePre.Load(rdrReader)
            End Using

            'to add serial number
            dt_MedicinePre_new.Columns.Add("Slno")
            dt_MedicinePre_new.Columns.Add("GenericName")
            dt_MedicinePre_new.Columns.Add("GenericCode")
            dt_MedicinePre_new.Columns.Add("MedicineName")
            dt_MedicinePre_new.Columns.Add("ItemCode")
            dt_MedicinePre_new.Columns.Add("Dosage")
            dt_MedicinePre_new.Columns.Add("Frequency")
            dt_MedicinePre_new.Columns.Add("FrequencyCode")
            dt_MedicinePre_new.Columns.Add("Route")
            dt_MedicinePre_new.Columns.Add("RouteCode")
            dt_MedicinePre_new.Columns.Add("Remarks")
            dt_MedicinePre_new.Columns.Add("Period")
            dt_MedicinePre_new.Columns.Add("Total_Qty")
            dt_MedicinePre_new.Columns.Add("Billed")
            dt_MedicinePre_new.Columns.Add("Cancelled")
            dt_MedicinePre_new.Columns.Add("VSC_SLNO")
            dt_MedicinePre_new.Columns.Add("MedicineDrugCode")
            dt_MedicinePre_new.Columns.Add("ROA_CODE")
            dt_MedicinePre_new.Columns.Add("DosageQty")
            dt_MedicinePre_new.Columns.Add("FullMedicineName")
            dt_MedicinePre_new.Columns.Add("MRP")
            dt_MedicinePre_new.Columns.Add("TotalValue", Type.GetType("System.Double"))
            dt_MedicinePre_new.Columns.Add("Saved")
            dt_MedicinePre_new.Columns.Add("Removed")
            dt_MedicinePre_new.Columns.Add("ItemSlno")
            dt_MedicinePre_new.Columns.Add("SendRequest")
            dt_MedicinePre_new.Columns.Add("NEWOREDIT_ITEM")

            dt_MedicinePre_new.Columns.Add("DO_CODE")
            dt_MedicinePre_new.Columns.Add("edt_date")
            dt_MedicinePre_new.Columns.Add("APPROVE")
            dt_MedicinePre_new.Columns.Add("ADV_STATUS")

            Dim drowResult As DataRow
            Dim drow_new As DataRow
            For Each drowResult In dt_MedicinePre.Rows

                drow_new = dt_MedicinePre_new.NewRow
                ' Slno restarts at 1 in VSN_ORDER order, while ItemSlno keeps the stored
                ' VSN_ORDER, so gaps in the stored order are visible only in ItemSlno.
                intMaxItemSlno = intMaxItemSlno + 1
                drow_new("Slno") = intMaxItemSlno
                drow_new("GenericName") = drowResult("GenericName")
                drow_new("GenericCode") = drowResult("GenericCode")
                drow_new("MedicineName") = drowResult("MedicineName")
                drow_new("ItemCode") = drowResult("ItemCode")

                If IsDBNull(drowResult("Dosage")) Then
                    drow_new("Dosage") = ""
                Else
                    drow_new("Dosage") = Val(drowResult("Dosage"))
                End If

                drow_new("Frequency") = drowResult("Frequency")
                drow_new("FrequencyCode") = drowResult("FrequencyCode")
                drow_new("Route") = drowResult("Route")
                drow_new("RouteCode") = drowResult("RouteCode")
                drow_new("Remarks") = drowResult("Remarks")
                drow_new("Period") = drowResult("Period")
                drow_new("Total_Qty") = drowResult("Total_Qty")

                drow_new("VSC_SLNO") = drowResult("VSC_SLNO")
                drow_new("MedicineDrugCode") = drowResult("MedicineDrugCode")
                drow_new("ROA_CODE") = drowResult("ROA_CODE")
                drow_new("DosageQty") = drowResult("DosageQty")
                drow_new("FullMedicineName") = drowResult("FullMedicineName")
                drow_new("MRP") = drowResult("MRP")
                drow_new("ItemSlno") = drowResult("Slno")
                drow_new("SendRequest") = drowResult("SendRequest")
                drow_new("NEWOREDIT_ITEM") = drowResult("NEWOREDIT_ITEM")

                drow_new("DO_CODE") = drowResult("DO_CODE")
                drow_new("edt_date") = drowResult("edt_date")
                drow_new("APPROVE") = drowResult("APPROVE")
                drow_new("ADV_STATUS") = drowResult("ADV_STATUS")

                ' TotalValue is typed Double; since MRP is 0, it comes out 0 for any numeric
                ' Total_Qty.
                drow_new("TotalValue") = drowResult("MRP") * drowResult("Total_Qty")

                ' Same lookup as in LoadIPPrescription but without the DRC_MODULE filter, so
                ' request lines from any module count toward Billed and Cancelled.
                _SqlString = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                _SqlString += " where A.DR_SLNO=B.DR_SLNO and A.VSC_SLNO ='" & SqlText(drowResult("VSC_SLNO")) & "' and B.DRN_ORDER=" & drowResult("Slno") & ""
                cmdCommand.CommandText = _SqlString
                Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                    If rdrReader.HasRows Then
                        rdrReader.Read()
                        If rdrReader.GetValue(1) > 0 Then
                            drow_new("Billed") = 1
                        Else
                            drow_new("Billed") = 0
                        End If

                        If rdrReader.GetValue(2) > 0 Then
                            drow_new("Cancelled") = 1
                        Else
                            drow_new("Cancelled") = 0
                        End If
                    Else
                        drow_new("Billed") = 0
                        drow_new("Cancelled") = 0
                    End If
                End Using


                drow_new("Saved") = 1
                drow_new("Removed") = 0

                dt_MedicinePre_new.Rows.Add(drow_new)

            Next

            conConnection.Close()

            Return dt_MedicinePre_new

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                  ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                  " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load IPApprovedPrescriptions", ex)


        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try

    End Function
    'Function to get generic list for Nurse Station
    Public Function GetGenericItemsforNS(ByVal PharmacyCode As String, ByVal strSearch As String) As DataTable
        ' Returns up to 100 distinct generics that have an active item stocked at the pharmacy's
        ' outlet, optionally matched by a substring of generic code or name. Returns Nothing on
        ' failure.
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""

        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            strsql = "    SELECT distinct  MEDGENCOMB.cm_code,"
            strsql += "   MEDGENCOMB.CMC_DESC "
            strsql += "   FROM MEDDESC,"
            strsql += "   PHAMEDDETL,"
            strsql += "    MEDGENCOMB WHERE     "
            strsql += "    MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE      AND MEDDESC.ITC_STATUS = 'Y' "
            strsql += "   AND MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE "
            strsql += "   and PHAMEDDETL.ou_code=(select ou_code from pharmacy where pH_Code='" + SqlText(PharmacyCode) + "')  "
            If strSearch <> "" Then
                strsql += " and (MEDGENCOMB.CM_CODE like '%" & SqlText(strSearch) & "%' or MEDGENCOMB.CMC_DESC like '%" & SqlText(strSearch) & "%') "
            End If
            strsql += "   ORDER BY  MEDGENCOMB.CMC_DESC"
            ' Wrapping the ordered query before applying ROWNUM keeps the first 100 generics by
            ' name rather than 100 arbitrary rows.
            strsql = "SELECT * FROM (" & strsql & ") WHERE ROWNUM <= 100"
            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the outlet and pharmacy code pairs that link the item's stock rows to a pharmacy
    ''' with the given code. Returns Nothing on failure.
    ''' </summary>
    Public Function CheckItemInPharmacy(ByVal ItemCode As String, ByVal PharmacyCode As String) As DataTable
        Dim dbDt As DataTable = New DataTable()
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""

        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            strsql = "select PHAMEDDETL.ou_code,pharmacy.ph_code from meddesc,PHAMEDDETL,pharmacy"
            strsql += " where meddesc.it_code = PHAMEDDETL.it_code"
            strsql += " and PHAMEDDETL.ou_code=pharmacy.ou_code"
            strsql += " and meddesc.it_code='" & SqlText(ItemCode) & "' and pharmacy.ph_code(+)='" & SqlText(PharmacyCode) & "'"

            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the request priority setting of an outlet, and for casualty the request outlet code
    ''' too. _from chooses the source; _OpcntrCode is the operation centre for "CA" and the outlet
    ''' code for "NS".
    ''' </summary>
    Public Function LoadOuCodePriority(ByVal _OpcntrCode As String, ByVal _MhCode As String, ByVal _from As String) As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim dbDt As DataTable = New DataTable
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            ' "CA" reads CASUALTYPARAM for the hospital and operation centre and outer-joins the
            ' outlet, so the outlet code comes back even when the outlet row is missing.
            If _from = "CA" Then
                strsql = " SELECT CASUALTYPARAM.CAC_REQOUCODE,outlet.ouc_reqpriority "
                strsql += "  FROM CASUALTYPARAM,outlet "
                strsql += " WHERE  CASUALTYPARAM.MH_CODE ='" + SqlText(_MhCode) + "' "
                strsql += "AND CASUALTYPARAM.CAC_REQOUCODE=outlet.ou_code(+)"
                strsql += "       AND CAC_OPCNTR ='" + SqlText(_OpcntrCode) + "' "
            ElseIf _from = "NS" Then
                strsql = " SELECT outlet.ouc_reqpriority "
                strsql += "  FROM outlet "
                strsql += " WHERE "
                strsql += "outlet.ou_code='" + SqlText(_OpcntrCode) + "' "
            End If

            ' For any _from other than "CA" or "NS" the command text stays empty, ExecuteReader
            ' throws, and the Catch logs it and returns Nothing.
            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the pharmacy code stored on a request header.
    ''' </summary>
    Public Function GetPharmacycode(ByVal drslno As String) As String
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Dim intCurrentYear As Integer = Date.Now.Year
        Dim strtype As String
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            strsql = "select ph_code from PATDRGREQMST where DR_SLNO = '" & SqlText(drslno) & "'"
            cmdCommand.CommandText = strsql
            ' No matching header makes ExecuteScalar return Nothing, ToString throws, and the
            ' method returns Nothing; a null PH_CODE gives an empty string.
            strtype = cmdCommand.ExecuteScalar().ToString


            Return strtype

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Saves a nurse-verified request. SaveMultiplePharmacy first moves lines for other pharmacies
    ''' into their own new requests; this method then writes the lines for the header's pharmacy,
    ''' renumbers them, logs the change, and updates, deletes or cancels the header. Returns the
    ''' request number, or "False" on failure.
    ''' </summary>
    Public Function SaveMedicineRequestPMR(ByVal _IpMedReqMast As IPMedicineRequestDto,
                                ByVal _IpMedReqDetList As List(Of IPMedicineRequestDto), Optional ByVal EntryFrom As String = "", Optional ByVal bReSave As Boolean = False) As String
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim sqlCon As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim trnTransaction As OleDb.OleDbTransaction
        ' Static retry count, reset on each fresh call; see SaveMedicineRequestForCommonPackage
        ' for how the count and the number increment behave.
        Static intReTryCounter As Integer
        Dim strRequestNo As String
        Dim strsql As String = ""
        Dim blnReturnStatus As Boolean
        Dim intTotal, intdrn_order As Integer
        Dim num As Integer
        Dim dt As New DataTable
        Try
            If Not bReSave Then intReTryCounter = 0
            strRequestNo = ""
            intdrn_order = 0
            num = 0
            intTotal = 0
            blnReturnStatus = False
            sqlCon.ConnectionString = _AppSetting.GetConnectionString
            sqlCon.Open()
            cmdCommand.Connection = sqlCon

            trnTransaction = sqlCon.BeginTransaction
            cmdCommand.Transaction = trnTransaction

            strRequestNo = _IpMedReqMast.ReqNo

            ' SaveMultiplePharmacy uses its own connection and commits on it, so its new requests
            ' stay written even if this method's transaction is rolled back later. It marks the
            ' lines it handles IsVerified, and reads and may change _IpMedReqMast.ReqNo, which the
            ' statements below then use.
            blnReturnStatus = SaveMultiplePharmacy(_IpMedReqMast, _IpMedReqDetList, "", False)

            If blnReturnStatus = True Then
                For Each Ipreqdt As IPMedicineRequestDto In _IpMedReqDetList

                    With Ipreqdt

                        ' Only lines for the header's own pharmacy are written here; the others
                        ' were handled by SaveMultiplePharmacy.
                        If .PhCode = _IpMedReqMast.PhCode Then
                            If Not .IsSaved Then
                                strsql = "INSERT INTO PATDRGREQDET( "
                                strsql += " IT_CODE,DRN_QTY,DRN_LOOSE,DR_SLNO,ITN_RATE,DRN_ORDER,DDC_MHCODE,DRC_NURSEVERIFY,DRC_VERIFYUSCODE,DRD_VERIFYDATE,DRC_CANCELUSCODE)"
                                strsql += " VALUES ('" & SqlText(.MedicineCode) & "'," & .Qty & "," & .Loose & _
                                   ",'" & SqlText(_IpMedReqMast.ReqNo) & "'," & .UnitAmount & ","

                                ' New lines are stored already verified by the current user, with
                                ' sysdate as verify date.
                                strsql += " " & .SaveOrder & ",'" & SqlText(.MultiHospitalCode) & "','Y','" & SqlText(_IpMedReqMast.UserCode) & "',sysdate,'" & SqlText(_IpMedReqMast.UserCode) & "')"

                                cmdCommand.CommandText = strsql
                                cmdCommand.ExecuteNonQuery()
                            End If

                            ' Edited lines are located by their SaveOrder within the request, not
                            ' by item code.
                            If .IsEdited Then
                                strsql = "UPDATE  PATDRGREQDET SET "
                                strsql += " IT_CODE='" & SqlText(.MedicineCode) & "',DRN_QTY='" & .Qty & "', DRN_LOOSE='" & .Loose & "' ,ITN_RATE=" & .UnitAmount & ",DRN_ORDER='" & .SaveOrder & "' "
                                strsql += ",DRC_NURSEVERIFY='Y',DRC_VERIFYUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "',DRD_VERIFYDATE=sysdate,DRC_CANCELUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "'   "
                                strsql += "  WHERE DRN_ORDER=" & .SaveOrder & " AND DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"

                                cmdCommand.CommandText = strsql
                                cmdCommand.ExecuteNonQuery()
                            End If
                            ' Removal marks the line with DRC_MARK 'Y' and cancels its full Qty
                            ' under the user code held in the session under UserCode, rather than
                            ' deleting it.
                            If .IsRemoved Then
                                strsql = ""
                                strsql = "update  PATDRGREQDET set DRC_MARK='Y',DRN_CANCELQTY=" & .Qty & ",DRC_CANCELUSCODE='" & SqlText(HttpContext.Current.Session("UserCode")) & "' "
                                strsql += " WHERE it_code='" & SqlText(.MedicineCode) & "' and DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"

                                cmdCommand.CommandText = strsql
                                cmdCommand.ExecuteNonQuery()
                            End If

                            If Not .IsRemoved Then
                                intTotal = intTotal + 1
                                strsql = "UPDATE  PATDRGREQDET SET "
                                strsql += " DRN_QTY='" & .Qty & "',DRN_LOOSE='" & .Loose & "',ITN_RATE=" & .UnitAmount & ","
                                strsql += " DRN_ORDER='" & intTotal & "',DRC_NURSEVERIFY='Y',DRC_VERIFYUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "',DRD_VERIFYDATE=sysdate "
                                strsql += "  WHERE DRN_ORDER=" & .SaveOrder & " AND DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"

                                cmdCommand.CommandText = strsql
                                cmdCommand.ExecuteNonQuery()
                            End If
                            ' Marking the line verified in memory tells later passes over the list
                            ' that it has been written.
                            .IsVerified = True
                            intdrn_order = intdrn_order + 1
                        End If
                    End With
                Next

                With _IpMedReqMast

                    ' One APPLOG row with action 'M' is written per save, whatever changed.
                    strsql = "INSERT  INTO APPLOG ( "
                    strsql += " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO, "
                    strsql += " US_CODE,APC_REASON,CREATED_US_CODE ) "
                    strsql += " VALUES ('NS',sysdate,'" & SqlText(_IpMedReqMast.ReqNo) & "', sysdate ,"
                    strsql += " 'MEDICINE REQUISITION',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(.OUCode) & "'),'M',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(.OUCode) & "'),'" & SqlText(.PatientNo) & "','" & SqlText(.UserCode) & "','','" & SqlText(.UserCode) & "')"

                    cmdCommand.CommandText = strsql
                    cmdCommand.ExecuteNonQuery()


                    strsql = "select count(*) from PATDRGREQDET where DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"
                    cmdCommand.CommandText = strsql
                    ' Counts the lines left under this request, after SaveMultiplePharmacy may
                    ' have moved some away.
                    num = cmdCommand.ExecuteScalar()

                    ' With lines left, the header is marked verified, its cancel mark cleared and
                    ' its fields refreshed; with none left, for example when every line went to
                    ' other pharmacies, the header row is deleted.
                    If num > 0 Then
                        strsql = "UPDATE PATDRGREQMST SET DRC_CANCEL='',DRC_VERIFY='Y',PH_CODE='" & SqlText(.PhCode) & _
                              "',IP_NO='" & SqlText(.IPNo) & "',OU_CODE='" & SqlText(.OUCode) & "',DRC_PRIORITY='" & SqlText(.PriorityStat) & _
                              "',DRC_DISCHARGEADVICE='" & SqlText(.DisReqStat) & "',DRC_BILLPAYMODE='" & SqlText(.paymentMode) & "' WHERE DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"
                        cmdCommand.CommandText = strsql
                        cmdCommand.ExecuteNonQuery()
                    Else
                        strsql = "Delete from PATDRGREQMST where DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"
                        cmdCommand.CommandText = strsql
                        cmdCommand.ExecuteNonQuery()

                    End If
                    ' When every line in the list is flagged removed, the header is cancelled with
                    ' the master's CancelReason. If the header was deleted just above, this update
                    ' matches no row.
                    If _IpMedReqDetList.Where(Function(_IpMedReqDetListItem) _IpMedReqDetListItem.IsRemoved).Select(Function(_IpMedReqDetListItem) _IpMedReqDetListItem).Count = _IpMedReqDetList.Count Then


                        strsql = "UPDATE  PATDRGREQMST  SET DRC_CANCEL='C',DRC_CANCELREASON = '" + _IpMedReqMast.CancelReason.Replace("'", "''") + "' "
                        strsql += " WHERE DR_SLNO='" & SqlText(_IpMedReqMast.ReqNo) & "'"
                        cmdCommand.CommandText = strsql
                        cmdCommand.ExecuteNonQuery()
                    End If

                End With
                ' The request number is returned only after this transaction commits.
                trnTransaction.Commit()
                sqlCon.Close()

                strRequestNo = _IpMedReqMast.ReqNo

                Return strRequestNo

            End If


        Catch ex As Exception
            ' Same retry rule as in SaveMedicineRequestForCommonPackage: only messages containing
            ' "PR_PATDRGREQMAST" after the first character retry, up to eleven times, each with
            ' the number raised by one, and the retry passes an empty EntryFrom.
            If ex.Message.IndexOf("PR_PATDRGREQMAST") > 0 Then
                If trnTransaction IsNot Nothing Then trnTransaction.Rollback()
                If intReTryCounter <= 10 Then
                    _IpMedReqMast.ReqNo = _IpMedReqMast.ReqNo.Substring(0, 2) + (Val(_IpMedReqMast.ReqNo.Substring(2)) + 1).ToString.PadLeft(8, "0")
                    _AppSetting.SaveTextToFile("IPMedicineRequestDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + _
                                               ", Retry with new number " + _IpMedReqMast.ReqNo, Nothing, "", "")
                    intReTryCounter = intReTryCounter + 1
                    Return SaveMedicineRequestPMR(_IpMedReqMast, _IpMedReqDetList, "", True)
                Else
                    _AppSetting.SaveTextToFile("IPMedicineRequestDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + _
                                               ", Retried 10 times and stop Saving", Nothing, "", "")

                    Return "False"
                End If

            End If
            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            If trnTransaction IsNot Nothing Then trnTransaction.Rollback()


            Return "False"
        Finally
            cmdCommand.Dispose()
            sqlCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Moves each line whose pharmacy differs from the header's into a new request for that
    ''' pharmacy, one new request per distinct pharmacy, all in one transaction, and returns True on
    ''' commit. Lines it handles are marked IsVerified so SaveMedicineRequestPMR skips them. On any
    ''' failure it rolls back and retries.
    ''' </summary>
    Public Function SaveMultiplePharmacy(ByVal _IpMedReqMast As IPMedicineRequestDto,
                                ByVal _IpMedReqDetList As List(Of IPMedicineRequestDto), Optional ByVal EntryFrom As String = "", Optional ByVal bReSave As Boolean = False) As Boolean
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim sqlCon As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim trnTransaction As OleDb.OleDbTransaction
        ' Static retry count, reset when bReSave is False and raised by each recursive retry.
        Static intReTryCounter As Integer
        Dim RequestNo As String
        Dim strsql As String = ""
        Dim blnReturnStatus As Boolean
        Dim itemcount, intTotal, intdrn_order As Integer
        Dim dt As New DataTable
        Dim lstPending As List(Of IPMedicineRequestDto) = Nothing

        Try
            If Not bReSave Then intReTryCounter = 0
            ' Remembers which lines were unverified at the start so that a failure can set them
            ' back to unverified and the retry processes them again.
            lstPending = _IpMedReqDetList.Where(Function(d) Not d.IsVerified).ToList()
            RequestNo = ""
            itemcount = 0
            intTotal = 0
            intdrn_order = 0
            blnReturnStatus = False
            dt = New DataTable()

            sqlCon.ConnectionString = _AppSetting.GetConnectionString
            sqlCon.Open()
            cmdCommand.Connection = sqlCon

            trnTransaction = sqlCon.BeginTransaction
            cmdCommand.Transaction = trnTransaction

            ' RequestNo keeps the header number that existing lines are stored under; moved and
            ' cancelled lines are found under it.
            RequestNo = _IpMedReqMast.ReqNo
            Dim strPhCode As String = ""
            Dim strNewrequestno As String = ""
            For Each Ipreqdt As IPMedicineRequestDto In _IpMedReqDetList
                strNewrequestno = ""
                With Ipreqdt
                    ' Lines for the header's own pharmacy are left to SaveMedicineRequestPMR.
                    If .PhCode <> _IpMedReqMast.PhCode Then
                        strPhCode = .PhCode
                        ' Lines already marked verified, including those picked up by an earlier
                        ' group in this loop, are skipped, so each other pharmacy gets one new
                        ' request.
                        If .IsVerified = False Then
                            ' A new number is fetched only on the first attempt; on a retry the
                            ' line keeps the number it got then, while the header number is still
                            ' raised in the Catch.
                            If Not bReSave Then
                                .ReqNo = GetMedRequestNumber(HttpContext.Current.Session("hoCode").ToString().Trim())
                            End If
                            strNewrequestno = .ReqNo
                            itemcount = 0
                            ' Line order in each new request starts at 1 and rises by one for each
                            ' line moved or inserted.
                            intTotal = 1
                            ' The new header copies patient, doctor, IP number, outlet, user,
                            ' priority and payment mode from the master, takes its pharmacy and
                            ' number from the line, and is stored verified with module 'NS' and an
                            ' empty CO_CODE.
                            strsql = "INSERT INTO PATDRGREQMST( "
                            strsql += " PT_NO,DO_CODE,DRD_DATE,PH_CODE,IP_NO,DR_SLNO,DRC_CANCEL,OU_CODE,US_CODE,DRC_PRIORITY, "
                            strsql += " DRC_DISCHARGEADVICE,CO_CODE,DRC_MHCODE,DRC_BILLPAYMODE,DRC_VERIFY,drc_module "
                            strsql += ") "
                            strsql += " VALUES ('" & SqlText(_IpMedReqMast.PatientNo) & "','" & SqlText(_IpMedReqMast.DoCode) & "',sysdate,'" & SqlText(.PhCode) & "', '" & SqlText(_IpMedReqMast.IPNo) & "' ,"
                            strsql += " '" & SqlText(.ReqNo) & "','','" & SqlText(_IpMedReqMast.OUCode) & "','" & SqlText(_IpMedReqMast.UserCode) & "','" & SqlText(_IpMedReqMast.PriorityStat) & "','" & SqlText(_IpMedReqMast.DisReqStat) & "','','" & SqlText(.MultiHospitalCode) & "','" & SqlText(_IpMedReqMast.paymentMode) & "','Y','NS' "
                            strsql += ")"
                            cmdCommand.CommandText = strsql
                            ' ExecuteNonQuery's row count converts to Boolean, so lines are
                            ' written only when the header insert affected a row.
                            If cmdCommand.ExecuteNonQuery() Then
                                ' An edited line already stored under the old request is moved by
                                ' changing its DR_SLNO to the new number, matched by item code
                                ' under the old number.
                                If .IsEdited Then
                                    strsql = "UPDATE  PATDRGREQDET SET  DR_SLNO='" & SqlText(.ReqNo) & "' ,"
                                    strsql += " IT_CODE='" & SqlText(.MedicineCode) & "',DRN_QTY='" & .Qty & "',DRN_LOOSE='" & .Loose & "',ITN_RATE=" & .UnitAmount & ",DRN_ORDER='" & intTotal & "' "
                                    strsql += ",DRC_NURSEVERIFY='Y',DRC_VERIFYUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "',DRD_VERIFYDATE=sysdate,DRC_CANCELUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "'   "
                                    strsql += "  WHERE IT_CODE='" & SqlText(.MedicineCode) & "' AND DR_SLNO='" & SqlText(RequestNo) & "'"

                                    cmdCommand.CommandText = strsql
                                    cmdCommand.ExecuteNonQuery()
                                    itemcount = itemcount + 1 'to capture applog entry - should be executed only once for same Pharmacy
                                    intTotal = intTotal + 1
                                End If
                                ' A line not yet stored is inserted directly under the new number.
                                If Not .IsSaved Then
                                    strsql = "INSERT INTO PATDRGREQDET( "
                                    strsql += " IT_CODE,DRN_QTY,DRN_LOOSE,DR_SLNO,ITN_RATE,DRN_ORDER,DDC_MHCODE,DRC_NURSEVERIFY,DRC_VERIFYUSCODE,DRD_VERIFYDATE,DRC_CANCELUSCODE)"
                                    strsql += " VALUES ('" & SqlText(.MedicineCode) & "'," & .Qty & "," & .Loose & _
                                              ",'" & SqlText(.ReqNo) & "'," & .UnitAmount & ","
                                    strsql += " " & intTotal & ",'" & SqlText(.MultiHospitalCode) & "','Y','" & SqlText(_IpMedReqMast.UserCode) & "',sysdate,'" & SqlText(_IpMedReqMast.UserCode) & "')"

                                    cmdCommand.CommandText = strsql
                                    cmdCommand.ExecuteNonQuery()
                                    intTotal = intTotal + 1
                                End If
                                ' A removed line stays under the old request and is marked
                                ' cancelled there; it is not moved.
                                If .IsRemoved Then
                                    strsql = ""
                                    strsql = "update  PATDRGREQDET set DRC_MARK='Y',DRN_CANCELQTY=" & .Qty & ",DRC_CANCELUSCODE='" & SqlText(HttpContext.Current.Session("UserCode")) & "' "
                                    strsql += " WHERE it_code='" & SqlText(.MedicineCode) & "' and DR_SLNO='" & SqlText(RequestNo) & "'"

                                    cmdCommand.CommandText = strsql
                                    cmdCommand.ExecuteNonQuery()
                                    itemcount = itemcount + 1 'to capture applog entry - should be executed only once for same Pharmacy
                                End If
                                .IsVerified = True
                                ' itemcount is raised here unconditionally, so the APPLOG insert
                                ' below runs once for each new request.
                                itemcount = itemcount + 1 'to capture applog entry - should be executed only once for same Pharmacy
                                Dim _dtldto1 As IPMedicineRequestDto
                                Dim _dtldto2 As List(Of IPMedicineRequestDto) = New List(Of IPMedicineRequestDto)
                                ' Gathers the remaining unverified lines for the same pharmacy so
                                ' they join this new request. With the header at P1 and lines
                                ' A(P1), B(P2), C(P3), D(P2), B and D share one new request and C
                                ' gets another.
                                _dtldto2 = _IpMedReqDetList.Where(Function(_dtldto) Not _dtldto.IsVerified And _dtldto.PhCode = strPhCode).Select(Function(_dtldto) _dtldto).ToList()
                                For Each _dtldto1 In _dtldto2
                                    With _dtldto1
                                        If .IsEdited Then
                                            strsql = "UPDATE  PATDRGREQDET SET  DR_SLNO='" & SqlText(strNewrequestno) & "' ,"
                                            strsql += " IT_CODE='" & SqlText(.MedicineCode) & "',DRN_QTY='" & .Qty & "',DRN_LOOSE='" & .Loose & "',ITN_RATE=" & .UnitAmount & ",DRN_ORDER='" & intTotal & "' "
                                            strsql += ",DRC_NURSEVERIFY='Y',DRC_VERIFYUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "',DRD_VERIFYDATE=sysdate,DRC_CANCELUSCODE='" & SqlText(_IpMedReqMast.UserCode) & "'   "
                                            strsql += "  WHERE IT_CODE='" & SqlText(.MedicineCode) & "' AND DR_SLNO='" & SqlText(RequestNo) & "'"

                                            cmdCommand.CommandText = strsql
                                            cmdCommand.ExecuteNonQuery()
                                            itemcount = itemcount + 1 'to capture applog entry - should be executed only once for same Pharmacy
                                            intTotal = intTotal + 1
                                        End If
                                        If Not .IsSaved Then
                                            strsql = "INSERT INTO PATDRGREQDET( "
                                            strsql += " IT_CODE,DRN_QTY,DRN_LOOSE,DR_SLNO,ITN_RATE,DRN_ORDER,DDC_MHCODE,DRC_NURSEVERIFY,DRC_VERIFYUSCODE,DRD_VERIFYDATE,DRC_CANCELUSCODE)"
                                            strsql += " VALUES ('" & SqlText(.MedicineCode) & "'," & .Qty & "," & .Loose & _
                                                      ",'" & SqlText(strNewrequestno) & "'," & .UnitAmount & ","
                                            strsql += " " & intTotal & ",'" & SqlText(.MultiHospitalCode) & "','Y','" & SqlText(_IpMedReqMast.UserCode) & "',sysdate,'" & SqlText(_IpMedReqMast.UserCode) & "')"

                                            cmdCommand.CommandText = strsql
                                            cmdCommand.ExecuteNonQuery()
                                            intTotal = intTotal + 1
                                        End If
                                        If .IsRemoved Then
                                            strsql = ""
                                            strsql = "update  PATDRGREQDET set DRC_MARK='Y',DRN_CANCELQTY=" & .Qty & ",DRC_CANCELUSCODE='" & SqlText(HttpContext.Current.Session("UserCode")) & "' "
                                            strsql += " WHERE it_code='" & SqlText(.MedicineCode) & "' and DR_SLNO='" & SqlText(RequestNo) & "'"

                                            cmdCommand.CommandText = strsql
                                            cmdCommand.ExecuteNonQuery()
                                            itemcount = itemcount + 1 'to capture applog entry - should be executed only once for same Pharmacy
                                        End If
                                        .IsVerified = True

                                    End With
                                Next

                                ' The log row is tied to the new request number with action 'M'.
                                If itemcount > 0 Then

                                    strsql = "INSERT  INTO APPLOG ( "
                                    strsql += " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO, "
                                    strsql += " US_CODE,APC_REASON,CREATED_US_CODE ) "
                                    strsql += " VALUES ('NS',sysdate,'" & SqlText(strNewrequestno) & "', sysdate ,"
                                    strsql += " 'MEDICINE REQUISITION',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(_IpMedReqMast.OUCode) & "'),'M',(SELECT OUC_DESC FROM OUTLET WHERE OU_CODE='" & SqlText(_IpMedReqMast.OUCode) & "'),'" & SqlText(_IpMedReqMast.PatientNo) & "','" & SqlText(_IpMedReqMast.UserCode) & "','','" & SqlText(_IpMedReqMast.UserCode) & "')"

                                    cmdCommand.CommandText = strsql
                                    cmdCommand.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    End If
                End With
            Next

            ' Once committed, the new requests stay even if SaveMedicineRequestPMR later fails.
            trnTransaction.Commit()
            trnTransaction = sqlCon.BeginTransaction
            cmdCommand.Transaction = trnTransaction

            sqlCon.Close()

            blnReturnStatus = True


            Return blnReturnStatus


        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                    " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Setting the pending lines back to unverified undoes the in-memory marks made before
            ' the failure, matching the rolled-back rows.
            If trnTransaction IsNot Nothing Then trnTransaction.Rollback()
            If lstPending IsNot Nothing Then lstPending.ForEach(Sub(d) d.IsVerified = False)

            ' Any exception leads here, not only the "PR_PATDRGREQMAST" case the other save
            ' methods test for; retries happen while the count is 0 through 10, then False is
            ' returned.
            If intReTryCounter <= 10 Then
                ' Raises the header number the same way as the other save methods: "XY00000123"
                ' becomes "XY00000124".
                _IpMedReqMast.ReqNo = _IpMedReqMast.ReqNo.Substring(0, 2) + (Val(_IpMedReqMast.ReqNo.Substring(2)) + 1).ToString.PadLeft(8, "0")
                _AppSetting.SaveTextToFile("IPMedicineRequestDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + _
                                           ", Retry with new number " + _IpMedReqMast.ReqNo, Nothing, "", "")
                intReTryCounter = intReTryCounter + 1
                Return SaveMultiplePharmacy(_IpMedReqMast, _IpMedReqDetList, "", True)
            Else
                _AppSetting.SaveTextToFile("IPMedicineRequestDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + _
                                           ", Retried 10 times and stop Saving", Nothing, "", "")

                Return False
            End If

        Finally
            cmdCommand.Dispose()
            sqlCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the payment types that are active and IP-applicable for the patient in the hospital
    ''' held in the session under hoCode. Returns Nothing on failure.
    ''' </summary>
    Public Function GetPaymentMode(ByVal _ptno As String) As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim dbDt As DataTable = New DataTable
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            strsql = "SELECT ptc_phip_paytype FROM PATIENT_PAYMENTTYPE"
            strsql += " WHERE NVL(PTC_IPAPPLICABLE,'N') = 'Y' "
            strsql += "AND  NVL(PTC_STATUS,'N') = 'Y' "
            strsql += "AND PT_NO='" & SqlText(_ptno) & "'"
            strsql += "AND MH_CODE='" & SqlText(HttpContext.Current.Session("hoCode").ToString().Trim()) & "'"

            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the nurse remarks stored on a request header; no matching header leads to Nothing
    ''' through the Catch, and null remarks give an empty string.
    ''' </summary>
    Public Function GetMedRemarks(ByVal drslno As String) As String
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Dim intCurrentYear As Integer = Date.Now.Year
        Dim strtype As String
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            strsql = "select DRC_NURSEREMARKS from PATDRGREQMST where DR_SLNO = '" & SqlText(drslno) & "'"
            cmdCommand.CommandText = strsql
            strtype = cmdCommand.ExecuteScalar().ToString


            Return strtype

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Lists, for one item and IP number, the ordered, sold and cancelled quantities on every
    ''' request line whose header is not cancelled, newest request number first. A null DRC_CANCEL
    ''' counts as not cancelled.
    ''' </summary>
    Public Function GetMedicinceCounts(ByVal itemcode As String, ByVal ipno As String) As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim dbDt As DataTable = New DataTable
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            strsql = " Select MEDDESC.ITC_DESC, PATDRGREQDET.IT_CODE, DRN_QTY,  DRN_SALEQTY, DRN_CANCELQTY "
            strsql += " from PATDRGREQMST, PATDRGREQDET, MEDDESC "
            strsql += " where PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO "
            strsql += " and PATDRGREQDET.IT_CODE = MEDDESC.IT_CODE AND NVL(PATDRGREQMST.DRC_CANCEL, 'N') = 'N' "
            strsql += " AND PATDRGREQMST.ip_no='" & SqlText(ipno) & "' "
            strsql += " AND PATDRGREQDET.it_code='" & SqlText(itemcode) & "' order by PATDRGREQMST.DR_SLNO desc "
            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns code and description of up to 100 active items by description, optionally matched by
    ''' a description substring. Returns Nothing on failure.
    ''' </summary>
    Public Function GetMedicineforIV(Optional ByVal filter As String = "") As DataTable

        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim dbDt As DataTable = New DataTable
        Dim strsql As String = ""
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection
            strsql = " select IT_code,itc_desc from meddesc where itc_status='Y' "
            If filter <> "" Then
                strsql += "  and  itc_desc like '%" & SqlText(filter) & "%'  "
            End If
            strsql += "order by itc_desc asc "
            strsql = "SELECT * FROM (" & strsql & ") WHERE ROWNUM <= 100"
            cmdCommand.CommandText = strsql

            Using rdrReader As OleDbDataReader = cmdCommand.ExecuteReader
                dbDt.Load(rdrReader)
            End Using

            Return dbDt

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the outlet code of a pharmacy.
    ''' </summary>
    Public Function GetPharmacuOutlet(ByVal PhCode As String) As String
        Dim _AppSetting As AppSettings = New AppSettings()
        Dim cmdCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim conConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strsql As String = ""
        Dim intCurrentYear As Integer = Date.Now.Year
        Dim strOut As String
        Try
            conConnection.ConnectionString = _AppSetting.GetConnectionString
            conConnection.Open()
            cmdCommand.Connection = conConnection

            strsql = "select OU_CODE from PHARMACY where PH_CODE = '" & SqlText(PhCode) & "'"
            cmdCommand.CommandText = strsql
            ' Concatenating with "" turns a missing pharmacy into an empty string instead of
            ' Nothing; Nothing comes back only when the query fails.
            strOut = cmdCommand.ExecuteScalar() & ""

            Return strOut

        Catch ex As Exception

            _AppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                     ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdCommand.Dispose()
            conConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Converts any value to text and doubles each single quote so it can sit inside a quoted SQL
    ''' literal: O'Brien becomes O''Brien. Convert.ToString gives an empty string for Nothing and
    ''' for DBNull, so those become ''. Numeric values such as Qty and UnitAmount are concatenated
    ''' without passing through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
