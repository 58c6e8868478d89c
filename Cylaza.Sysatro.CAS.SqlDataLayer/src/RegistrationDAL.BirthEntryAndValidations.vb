' Reads registration data from an Oracle-dialect database over OleDb for the RegistrationDAL
' partial class. It returns a full patient record for birth entry, an active TPA list, insurance,
' doctor, policy and hospital-sender lookups used for validation, and a taluk list. Every method
' opens its own connection from the AppSettings connection string and builds SQL with positional
' "?" placeholders. It loads the reader into a DataTable or reads a single value, then disposes
' the command and connection in Finally. Several queries are scoped to the hospital code held in
' the "HoCode" session entry. Failures are logged through SaveTextToFile with the current request
' URL and then rethrown wrapped, except in GetTPANameOP, which returns Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.Data.OleDb

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns the patient row for the given PT_NO, widened with lookup descriptions, a formatted
    ''' age, blood group text, receipt totals and address-area names. The result is a DataTable with
    ''' zero rows when PT_NO has no match. Type and IPNO are accepted but not read by the query.
    ''' When rpcslno is non-empty it selects which receipt row is joined in. Otherwise the patient's
    ''' own RPC_SLNO is used.
    ''' </summary>
    Public Function GetBirthEntryReg(ByVal PatientId As String, Optional ByVal Type As String = "", Optional ByVal IPNO As String = "", Optional ByVal rpcslno As String = "") As DataTable
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _poPatDataTable As New DataTable
        Dim sSql As String = ""
        Try
            ' The connection is opened here and closed before the return. Dispose in Finally also
            ' releases it when any step throws.
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection

            ' Several columns are selected more than once under the same or a different alias,
            ' such as PTC_MRDSERNO and PTC_PTTYPE. DataTable.Load turns these into distinct column
            ' names, so callers should read them by the alias they expect.
            sSql = " SELECT E.HO_CODE PT_MH_CODE, "
            sSql = sSql & "       A.SA_CODE SalutationCode, "
            sSql = sSql & "       ptc_guardian, "
            sSql = sSql & "       ptc_mothername, "
            sSql = sSql & "       ptc_fathername, "
            sSql = sSql & "       A.st_code, "
            sSql = sSql & "       st.ST_DESC, "
            sSql = sSql & "       A.FIRSTNAME, "
            sSql = sSql & "       A.MIDDLENAME PtMiddleName, "
            sSql = sSql & "       A.LASTNAME PtLastName, "
            sSql = sSql & "       A.PT_NO PT_NO, "
            sSql = sSql & "       A.PTC_MRDSERNO,"
            sSql = sSql & "       A.PTD_DATE PTD_DATE, "
            sSql = sSql & "       A.PTC_MRDSERNO,"
            sSql = sSql & "       B.SAC_ALIAS PTC_TITLE, "
            sSql = sSql & "       A.PTC_PTNAME PTC_PTNAME, "
            sSql = sSql & "       A.PTC_TYPE, "
            sSql = sSql & "       A.PTC_SEX PTC_SEX, "
            sSql = sSql & "       A.PTD_DOB PTD_DOB, "
            sSql = sSql & "       NVL (A.PTN_DAYAGE, 0) PTN_DAYAGE, "
            ' Builds a compact age from the three age parts, dropping any part that is zero or
            ' null. For example, year 2, month 0 and day 5 give "2Y 5D " with a trailing space. In
            ' Oracle '' is null, and concatenating null adds nothing.
            sSql = sSql & "          DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
            sSql = sSql & "       || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
            sSql = sSql & "       || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D ') "
            sSql = sSql & "          AS PtAge, "
            sSql = sSql & "       NVL (A.PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            sSql = sSql & "       NVL (A.PTN_YEARAGE, 0) PTN_YEARAGE, "
            sSql = sSql & "       A.PTC_SERVNO PTC_SERVNO, "
            sSql = sSql & "       A.PTC_LOADD1 PTC_LOADD1, "
            sSql = sSql & "       A.PTC_LOADD2 PTC_LOADD2, "
            sSql = sSql & "       A.PTC_LOADD3 PTC_LOADD3, "
            sSql = sSql & "       A.PTC_LOADD4 PTC_LOADD4, "
            sSql = sSql & "       A.PTC_LOPIN PTC_LOPIN, "
            sSql = sSql & "       A.PTC_PRADD1 PTC_PRADD1, "
            sSql = sSql & "       A.PTC_PRADD2 PTC_PRADD2, "
            sSql = sSql & "       A.PTC_PRADD3 PTC_PRADD3, "
            sSql = sSql & "       A.PTC_PRADD4 PTC_PRADD4, "
            sSql = sSql & "       A.PTC_PRPIN PRPIN, "
            sSql = sSql & "       A.PTC_KINCONTACTNO, "
            sSql = sSql & "       A.PTC_FAX FAX, "
            sSql = sSql & "       A.NC_CODE NATIONALCODE, "
            sSql = sSql & "       A.OR_CODE ORGANISATIONCODE, "
            sSql = sSql & "       A.PTC_PRPHONE PRPHONE, "
            sSql = sSql & "       A.RL_CODE RELIGIONCODE, "
            sSql = sSql & "       A.RG_CODE REGIONCODE, "
            sSql = sSql & "       A.BG_CODE BLOODGROUPCODE, "
            sSql = sSql & "       L.BGC_NAME BLOODGROUP, "
            ' Produces the blood group with its Rh sign: name "B" with Rh type 'P' gives "B +",
            ' and 'N' gives "B -". Any other Rh value leaves just the name and a space.
            sSql = sSql & "       L.BGC_NAME|| ' '|| DECODE (L.BGC_RHTYPE,'P', '+',(DECODE (L.BGC_RHTYPE, 'N', '-', ''))) BLGROUP, "
            sSql = sSql & "       L.BGC_RHTYPE BGTYPE, "
            sSql = sSql & "       A.PTC_FOREIGNER FOREIGNER, "
            sSql = sSql & "       A.CT_CODE CT_CODE, "
            sSql = sSql & "       A.PTC_LOPHONE PTC_LOPHONE, "
            sSql = sSql & "       A.PTC_MOBILE PTC_MOBILE, "
            sSql = sSql & "       A.PTC_EMAIL PTC_EMAIL, "
            sSql = sSql & "       C.RGC_DESC REGION, "
            sSql = sSql & "       D.RLC_DESC RELIGION, "
            sSql = sSql & "       A.PTD_RENW PTD_RENW, "
            sSql = sSql & "       A.PTD_OLDRNW PTD_OLDRNW, "
            sSql = sSql & "       F.USC_NAME UserName, "
            sSql = sSql & "       A.PTD_EDDATE PTD_EDDATE, "
            sSql = sSql & "       A.PTC_INSURANCE PTC_INSURANCE, "
            sSql = sSql & "       A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY, "
            sSql = sSql & "       A.PTC_FOREIGNER PTC_FOREIGNER, "
            sSql = sSql & "       A.PTC_NATIONALITY PTC_NATIONALITY, "
            sSql = sSql & "       A.PTC_LANGUAGE PTC_LANGUAGE, "
            sSql = sSql & "       A.PTC_ALERT PTC_ALERT, "
            sSql = sSql & "       A.PTC_ALERTREM PTC_ALERTREM, "
            sSql = sSql & "       A.PTC_CIVILCARDNO PTC_CIVILCARDNO, "
            ' PTC_ACTIVE is a constant 'Y' for every returned row, not a stored column.
            sSql = sSql & "       'Y' PTC_ACTIVE, "
            sSql = sSql & "       G.MSC_DESC MARRITALSTATUS, "
            sSql = sSql & "       A.MS_CODE MaritalCode, "
            sSql = sSql & "       A.PTC_PATIENTIMAGENAME PatientPhoto, "
            sSql = sSql & "       H.IS_DESC SourceOfInformation, "
            sSql = sSql & "       A.IS_CODE SOURCEINFOCODE, "
            sSql = sSql & "       I.OCC_DESC Occupation, "
            sSql = sSql & "       A.OC_CODE OccupationCode, "
            sSql = sSql & "       A.ptc_relation NextOfKin, "
            sSql = sSql & "       A.RE_CODE RELATIONCODE, "
            sSql = sSql & "       K.REC_DESC KinRelation, "
            sSql = sSql & "       J.DOC_NAME LastVisitedDoctor, "
            sSql = sSql & "       NVL (A.Ptc_alert, 'N') PtAlert, "
            sSql = sSql & "       NVL (A.ptc_alertrem, '') PtAlertRemarks, "
            sSql = sSql & "       O.ORC_DESC ORGANISATION, "
            sSql = sSql & "       A.PT_CODE AS PTCODE, "
            sSql = sSql & "       A.PTC_EMPID EmployeeID, "
            sSql = sSql & "       A.ptc_docname RefDoctor, "
            sSql = sSql & "       A.ptc_hosname RefFrom, "
            sSql = sSql & "       A.ptc_desig PtDesignation, "
            sSql = sSql & "       A.PTC_PRADD5 PTC_PRADD5, "
            sSql = sSql & "       A.DO_CODE, "
            sSql = sSql & "       A.VSC_SLNO, "
            sSql = sSql & "      A. RPC_SLNO, "
            sSql = sSql & "       A.PT_CODE, "
            sSql = sSql & "       A.PTC_PTTYPE, "
            sSql = sSql & "       A.PTN_REGFEE, "
            sSql = sSql & "       A.PTN_TOTAL, "
            sSql = sSql & "       A.SC_CODE, "
            sSql = sSql & "       A.CU_CODE, "
            sSql = sSql & "       CT.CUC_NAME, "
            sSql = sSql & "       SC.SCC_DESC, "
            sSql = sSql & "       A.PTC_PTTYPE, "
            sSql = sSql & "       A.PTC_FILETYPE, "
            sSql = sSql & "       A.PTC_FATHERNAME, "
            sSql = sSql & "       A.PTC_MOTHERNAME, "
            ' Ptpay adds the receipt's cash, card and cheque amounts, treating nulls as zero. For
            ' example, cash 100, card null and cheque 50 give 150. With no joined receipt all
            ' three are null, so Ptpay is 0.
            sSql = sSql & "       RP.RP_NO ,A.PTC_ENT,A.PTN_RELAGE,A.PTC_RELSEX,A.PTN_ANNINCOME,A.PTC_CNCODE,A.VT_CODE,PTC_IDENTIFICATIONMARK,(Nvl(Rpn_Cash,0) + Nvl(Rpn_Card,0)+Nvl(Rpn_Cheque,0)) Ptpay, "
            sSql = sSql & "       A.TK_CODE,T.TKC_DESC,A.PTC_DTCODE,A.PTC_PRTKCODE,A.PTC_PRDTCODE,A.PTC_PRSTCODE,A.PTC_PRRGCODE, "
            ' These scalar subqueries resolve district, taluk, state and region names for both
            ' address blocks. Each returns null when the code has no match.
            sSql = sSql & "       (SELECT DT_DESC FROM DISTRICT WHERE DISTRICT.DT_CODE = A.PTC_DTCODE) DT_DESC,"
            sSql = sSql & "       (SELECT TKC_DESC FROM TALUK WHERE TALUK.TK_CODE = A.PTC_PRTKCODE) PRTKC_DESC,"
            sSql = sSql & "       (SELECT DT_DESC FROM DISTRICT WHERE DISTRICT.DT_CODE = A.PTC_PRDTCODE) PRDT_DESC,"
            sSql = sSql & "       (SELECT ST_DESC FROM STATE WHERE STATE.ST_CODE = A.PTC_PRSTCODE) PRST_DESC,"
            sSql = sSql & "       (SELECT RGC_DESC FROM REGION WHERE REGION.RG_CODE = A.PTC_PRRGCODE) PRRGC_DESC, "
            sSql = sSql & "       rp.Rpc_Arslno,A.PTC_SPOUSE,A.PTC_RETIRED,A.PTC_OFFPHONE,A.SRM_ED_VC_RELATION, "
            sSql = sSql & "       (SELECT REC_DESC FROM RELATION WHERE RELATION.RE_CODE = A.SRM_ED_VC_RELATION) Emprelation, "
            sSql = sSql & "       A.PTC_GUARD_RECODE,(SELECT REC_DESC FROM RELATION WHERE RELATION.RE_CODE = A.PTC_GUARD_RECODE) Guardrelation,"
            sSql = sSql & "       Ptc_Spouseoccode,(Select Occ_Desc From Occupation Where A.Ptc_Spouseoccode = Occupation.Oc_Code) SpouseOccupation, "
            sSql = sSql & "       Ptc_Spousebgcode,(Select Bgc_Name|| ' '|| Decode (Bgc_Rhtype,'P', '+',(Decode (Bgc_Rhtype, 'N', '-', ''))) Blgroup From Bloodgroup Where A.Ptc_Spousebgcode = Bloodgroup.Bg_Code) SpouseBlood,"
            sSql = sSql & "       Ptc_Rhstatus, Ptc_Spouserhstatus,Ptn_Marriageage,Ptn_Spousemarriageage, Ptc_Qualification, Ptc_Spousequalifiation, Ptc_Custapprovalno,"
            sSql = sSql & "       Ptd_Custapprovaldt, A.Ptc_Offempid, Ag_Code,(Select Agc_Name From Agents Where A.Ag_Code = Agents.Ag_Code) AgentName,"
            ' The employee is matched on trimmed alias against the trimmed receipt employee code,
            ' so padding differences on either side still match.
            sSql = sSql & "       rp.Rpc_Staffcredit,rp.Rpc_Empcode,(Select Emc_Alias || ' ' || Emc_Name From Employmast Where Trim(Emc_Alias) = Trim(rp.Rpc_Empcode)) EmcName"
            sSql = sSql & "  FROM PATIENT A, "
            sSql = sSql & "       SALUTATION B, "
            sSql = sSql & "       REGION C, "
            sSql = sSql & "       RELIGION D, "
            sSql = sSql & "       HOSPITAL E, "
            sSql = sSql & "       USERS F, "
            sSql = sSql & "       MSTATUS G, "
            sSql = sSql & "       introductionsource H, "
            sSql = sSql & "       occupation I, "
            sSql = sSql & "       doctor J, "
            sSql = sSql & "       relation K, "
            sSql = sSql & "       BLOODGROUP L, "
            sSql = sSql & "       ORGANISATION O, "
            sSql = sSql & "       state st, "
            sSql = sSql & "       customer ct, "
            sSql = sSql & "       schememast sc, "
            sSql = sSql & "       receiptmast rp, "
            sSql = sSql & "       TALUK T"
            ' The (+) markers make these outer joins, so the patient row is still returned when
            ' any lookup code is null or unmatched; the looked-up columns then come back null.
            sSql = sSql & " WHERE     A.SA_CODE = B.SA_CODE(+) "
            sSql = sSql & "       AND A.RG_CODE = C.RG_CODE(+) "
            sSql = sSql & "       AND A.RL_CODE = D.RL_CODE(+) "
            sSql = sSql & "       AND A.US_CODE = F.US_CODE(+) "
            sSql = sSql & "       AND A.MS_CODE = G.MS_CODE(+) "
            sSql = sSql & "       AND A.IS_CODE = H.IS_CODE(+) "
            sSql = sSql & "       AND A.OC_CODE = I.OC_CODE(+) "
            sSql = sSql & "       AND A.RE_CODE = K.RE_CODE(+) "
            sSql = sSql & "       AND A.PTC_LADOCODE = J.DO_CODE(+) "
            sSql = sSql & "       AND A.BG_CODE = L.BG_CODE(+) "
            sSql = sSql & "       AND A.TK_CODE = T.TK_CODE(+) "
            sSql = sSql & "       AND A.OR_CODE = O.OR_CODE(+) "
            ' The hospital join is written with (+) on the HOSPITAL side, so a patient whose
            ' PTC_MHCODE matches no hospital still returns, with PT_MH_CODE null.
            sSql = sSql & "       AND E.HO_CODE(+) = A.PTC_MHCODE "
            sSql = sSql & "       AND st.st_code(+) = A.st_code "
            sSql = sSql & "       AND CT.CU_CODE(+) = A.CU_CODE "
            sSql = sSql & "       AND SC.SC_CODE(+) = A.SC_CODE "
            ' With rpcslno given, the receipt is selected by its serial number alone and the join
            ' is inner. A receipt with that number must exist or no row returns. That receipt is
            ' not compared to the patient's own RPC_SLNO.
            If rpcslno <> "" Then
                ' OleDb binds "?" placeholders by position, not by name. This parameter must be
                ' added before @PatientId because its placeholder comes first in the text.
                sSql = sSql & "       and RP.RPC_SLNO = ?  "
                _poCommand.Parameters.AddWithValue("@rpcslno", rpcslno)
            Else
                sSql = sSql & "       and RP.RPC_SLNO (+)= A.RPC_SLNO  "
            End If

            ' The PT_NO placeholder is always last, so PatientId is always the last parameter
            ' added, in both branches.
            sSql = sSql & "       AND A.PT_NO = ? "
            _poCommand.Parameters.AddWithValue("@PatientId", PatientId)
            _poCommand.CommandText = sSql
            ' Load reads every row and column from the reader; the Using block closes the reader
            ' before the connection is closed.
            Using _poDataReader As OleDb.OleDbDataReader = _poCommand.ExecuteReader
                _poPatDataTable.Load(_poDataReader)
            End Using
            _poDBConnection.Close()
            Return _poPatDataTable
        Catch _oExcept As System.Exception
            ' Logs the class and method name, the exception message and the current request's
            ' RawUrl. This needs an active HttpContext; outside a web request, building the
            ' message itself fails.
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _oExcept.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _oExcept, "", "")
            ' The caller receives a generic "Failed " exception with the original error kept as
            ' InnerException.
            Throw New System.Exception("Failed ", _oExcept)
        Finally
            ' Runs on both success and failure, so the command and connection are released even
            ' after the explicit Close.
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns active TPAs whose name contains sFilter, ignoring case, with their scheme code and
    ''' description, ordered by name. On any error it logs and returns Nothing instead of throwing,
    ''' so callers must check for Nothing.
    ''' </summary>
    Public Function GetTPANameOP(Optional ByVal sFilter As String = "") As DataTable
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _thRegDataTable As New DataTable
        Dim sSql As String = ""
        Dim sQuery As Object
        Dim sMultiHosp As String
        Try
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection
            ' ExecuteScalar takes the first column of the first HOSPITAL row. Convert.ToString
            ' turns a null or DBNull result into "", which falls through to the single-hospital
            ' query below.
            sSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            _poCommand.CommandText = sSql
            sQuery = Convert.ToString(_poCommand.ExecuteScalar)
            ' A missing "Multi" appSettings entry is treated as "N".
            sMultiHosp = ConfigurationManager.AppSettings.Item("Multi")
            If IsNothing(sMultiHosp) Then
                sMultiHosp = "N"
            End If

            ' The per-hospital TPA mapping is used only when the database flag and the
            ' configuration flag are both exactly "Y". Any other combination, such as "Y" and "y",
            ' lists TPAs from TPAMASTER alone.
            If sQuery = "Y" And sMultiHosp = "Y" Then
                sSql = "SELECT A.TP_CODE TPACode,A.TPA_NAME TPAName,A.TPA_SCCODE TPASchemeCode,D.SCC_DESC SCHEME "
                sSql = sSql & " FROM TPAMASTER A,CUSTOMER_MULTI B,TPA_MULTI C,SCHEMEMAST D "
                sSql = sSql & " WHERE "
                ' The filter is trimmed and upper-cased and compared with UPPER(TPA_NAME), so
                ' "star" matches "Star Health". An empty filter makes the pattern '%%', which
                ' matches every non-null name.
                sSql = sSql & " A.TPA_STATUS = 'Y' AND UPPER(A.TPA_NAME) LIKE '%' || ? || '%' "
                _poCommand.Parameters.AddWithValue("@sFilter", sFilter.Trim().ToUpper)
                sSql = sSql & " AND C.TP_CODE = A.TP_CODE"
                sSql = sSql & " AND C.TPC_STATUS = 'Y'  "
                sSql = sSql & " AND C.MH_CODE = ? "
                ' Reads the hospital code from session. A missing "HoCode" entry makes ToString
                ' throw, which takes the catch path and returns Nothing. This parameter is second
                ' because its placeholder follows the name filter.
                _poCommand.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                ' A TPA is listed only when its TPA_MULTI mapping for this hospital is active and
                ' its customer also has an active CUSTOMER_MULTI row for the same hospital.
                sSql = sSql & " AND C.MH_CODE = B.MH_CODE    "
                sSql = sSql & " AND B.CUC_STATUS = 'Y' AND A.CU_CODE = B.CU_CODE "
                sSql = sSql & " AND A.TPA_SCCODE = D.SC_CODE(+) "
                sSql = sSql & " ORDER BY TPA_NAME "
            Else
                ' In the single-hospital case, only the TPA status and the name filter restrict
                ' the rows, and the scheme is outer-joined so TPAs without a scheme still appear.
                sSql = "SELECT TP_CODE TPACode,TPA_NAME TPAName,A.TPA_SCCODE TPASchemeCode,B.SCC_DESC SCHEME "
                sSql = sSql & " FROM TPAMASTER A,SCHEMEMAST B "
                sSql = sSql & " WHERE  A.TPA_SCCODE = B.SC_CODE(+) "
                sSql = sSql & " AND A.TPA_STATUS = 'Y' AND UPPER(A.TPA_NAME) LIKE '%' || ? || '%' "
                _poCommand.Parameters.AddWithValue("@sFilter", sFilter.Trim().ToUpper)
                sSql = sSql & " ORDER BY TPA_NAME "
            End If
            _poCommand.CommandText = sSql

            Using _poDataReader As OleDb.OleDbDataReader = _poCommand.ExecuteReader
                _thRegDataTable.Load(_poDataReader)

            End Using
            _poDBConnection.Close()
            Return _thRegDataTable
        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the online-validation user name and password, payer and receiver ids and API
    ''' description stored for one insurance code. The table has no rows when the code is unknown;
    ''' errors are logged and rethrown wrapped.
    ''' </summary>
    Public Function Validation_Insurancedetails(ByVal inCode As String) As DataTable
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _UserGroupDTOList As New List(Of UserGroupDto)
        Dim _thRegDataTable As New DataTable
        Dim sSql As String = ""
        Try
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection

            sSql = "Select Inc_Onlinevalidusername Username,Inc_Onlinevalidpass Password, "
            sSql = sSql & "Inc_Payerid,Inc_Receiverid,Inc_Apidesc "
            sSql = sSql & " From Insurancemaster "
            sSql = sSql & " Where In_Code = ?"
            _poCommand.Parameters.AddWithValue("@inCode", inCode)

            _poCommand.CommandText = sSql

            Using _poDataReader As OleDb.OleDbDataReader = _poCommand.ExecuteReader
                _thRegDataTable.Load(_poDataReader)
            End Using
            _poDBConnection.Close()
            Return _thRegDataTable
        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table holding the registration number of the doctor with this code, or
    ''' no rows when the code is unknown.
    ''' </summary>
    Public Function Validation_Doctordetails(ByVal doCode As String) As DataTable
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _UserGroupDTOList As New List(Of UserGroupDto)
        Dim _thRegDataTable As New DataTable
        Dim sSql As String = ""
        Try
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection

            sSql = "Select Doc_Regno "
            sSql = sSql & " From Doctor "
            sSql = sSql & " Where Do_Code = ?"
            _poCommand.Parameters.AddWithValue("@doCode", doCode)

            _poCommand.CommandText = sSql

            Using _poDataReader As OleDb.OleDbDataReader = _poCommand.ExecuteReader
                _thRegDataTable.Load(_poDataReader)
            End Using
            _poDBConnection.Close()
            Return _thRegDataTable
        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns policies with their scheme for the given payer id, limited to the hospital in the
    ''' "HoCode" session entry. Policies whose scheme code has no SCHEMEMAST row are excluded
    ''' because the join is inner. The inCode argument does not enter the query.
    ''' </summary>
    Public Function Validation_Policydetails(ByVal payId As String, ByVal inCode As String) As DataTable
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _UserGroupDTOList As New List(Of UserGroupDto)
        Dim _thRegDataTable As New DataTable
        Dim sSql As String = ""
        Try
            Dim _poDataReader As OleDb.OleDbDataReader
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection

            sSql = "Select Policymaster.Po_Code,Policymaster.Poc_Name,Schememast.Sc_Code,Schememast.Scc_Desc "
            sSql = sSql & " From Policymaster,Schememast "
            sSql = sSql & " Where Policymaster.Sc_Code = Schememast.Sc_Code And Policymaster.Poc_Payerid = ? And Policymaster.Mh_Code = ?"
            _poCommand.Parameters.AddWithValue("@payId", payId)
            ' Added second to match the order of the two placeholders. A missing session entry
            ' throws here and is logged and rethrown.
            _poCommand.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())

            _poCommand.CommandText = sSql

            _poDataReader = _poCommand.ExecuteReader
            ' The reader is obtained before the Using block but is still disposed when the block
            ' exits.
            Using _poDataReader
                _thRegDataTable.Load(_poDataReader)
            End Using
            _poDBConnection.Close()
            Return _thRegDataTable
        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the sender id configured for the hospital in the "HoCode" session entry. It returns
    ''' "" when the hospital has no row or the value is null.
    ''' </summary>
    Public Function Validation_Hospitaldetails() As String
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _UserGroupDTOList As New List(Of UserGroupDto)
        Dim _sendId As String = ""
        Dim _thDatatable As New DataTable
        Dim sSql As String = ""
        Try
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection

            ' NVL with '' still yields null in Oracle, since '' is null there. The DBNull check
            ' below is what actually converts a missing sender id to "".
            sSql = "Select Nvl(Hoc_Senderid,'') Hoc_Senderid From Multihospital Where Mh_Code = ?"
            _poCommand.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            _poCommand.CommandText = sSql

            Using _poDataReader As OleDb.OleDbDataReader = _poCommand.ExecuteReader
                _thDatatable.Load(_poDataReader)
            End Using
            If _thDatatable.Rows.Count > 0 Then
                ' Only the first row is read. If several MULTIHOSPITAL rows share the code, the
                ' first one returned wins.
                _sendId = If(IsDBNull(_thDatatable.Rows(0).Item("Hoc_Senderid")) = True, "", _thDatatable.Rows(0).Item("Hoc_Senderid").ToString)
            Else
                _sendId = ""
            End If

            _poDBConnection.Close()
            Return _sendId
        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active taluks with their district and state, optionally filtered by a name fragment
    ''' and capped at nRows rows. A null filter makes Trim throw, and the error is logged and
    ''' rethrown.
    ''' </summary>
    Public Function GetTaluk(ByVal filter As String, Optional ByVal nRows As Integer = 0) As DataTable
        Dim _apps As New AppSettings
        Dim _poDBConnection As New OleDb.OleDbConnection
        Dim _poCommand As New OleDb.OleDbCommand
        Dim _clsDbFunctions As New ClassDbFunctions
        Dim _thTable As New DataTable
        Dim sSql As String = ""
        Try
            _poDBConnection.ConnectionString = _apps.GetConnectionString()
            _poDBConnection.Open()
            _poCommand.Connection = _poDBConnection

            sSql = "Select Taluk.Tk_Code,Taluk.Tkc_Desc, "
            sSql = sSql & "District.Dt_Code,District.Dt_Desc,State.St_Code,State.St_Desc "
            sSql = sSql & "From Taluk,District,State "
            ' District and state are outer-joined, and their status tests carry (+). A taluk whose
            ' district or state is missing or inactive is still listed, with those columns null
            ' rather than the row dropped.
            sSql = sSql & "Where Taluk.Dt_Code = District.Dt_Code(+) "
            sSql = sSql & "And District.St_Code = State.St_Code(+) "
            ' A taluk with a null status counts as inactive and is excluded.
            sSql = sSql & "And Nvl(Taluk.Tkc_Status,'N') = 'Y' "
            sSql = sSql & "And District.Dtc_Status(+) = 'Y' "
            sSql = sSql & "And State.Stc_Status(+) = 'Y' "

            ' Whether to filter is decided on the trimmed text, but the bound value is the
            ' untrimmed upper-cased filter. It is matched against Tkc_Desc as stored, so "  ab"
            ' searches for "  AB" and lower-case descriptions do not match an upper-cased
            ' fragment.
            If filter.Trim.Length > 0 Then
                sSql = sSql & "And Taluk.Tkc_Desc Like '%' || ? || '%' "
                _poCommand.Parameters.AddWithValue("@filter", filter.ToUpper)
            End If
            ' The rows are sorted before the cap, so it keeps the first nRows alphabetically. Zero
            ' or a negative count means no cap.
            sSql = sSql & " Order By Taluk.Tkc_Desc"
            If nRows > 0 Then
                ' The ordered query is wrapped so Rownum applies after sorting. For example, nRows
                ' 10 yields "select * from (... Order By Taluk.Tkc_Desc) where Rownum <= 10".
                ' nRows is an Integer, so concatenating it cannot change the statement's shape.
                sSql = "select * from (" & sSql & ") where Rownum <= " & CStr(nRows)
            End If
            _poCommand.CommandText = sSql

            Using _poDataReader As OleDb.OleDbDataReader = _poCommand.ExecuteReader
                _thTable.Load(_poDataReader)

            End Using
            _poDBConnection.Close()

            Return _thTable
        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            _poCommand.Dispose()
            _poDBConnection.Dispose()
        End Try
    End Function
End Class
