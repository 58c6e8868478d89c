' Reads and updates the Oracle data behind an inpatient discharge. This covers the admission row
' and the pharmacy, procedure, surgery and pharmacy-return requisitions of an IP number, split
' into pending, completed and cancelled, plus the billing, death, housekeeping and bed checks.
' Every statement uses positional OleDb ? marks, so values must be added in the order the marks
' appear. Most methods share the fields _sqlCon, _oleDbCommand, ssql and _dt, reopening the
' connection on each call and disposing it in Finally; the rest use local variables that shadow
' those fields. CancelDischargeRequest and DeleteDischargeEntry write inside one transaction held
' in _oleDbTrans and roll back on any exception.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Public Class DischargeEntryDAL
#Region "Declaration"
    ''' <summary>
    ''' Supplies the connection string and the SaveTextToFile error log for every method that does
    ''' not declare its own AppSettings local.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' Shared connection. Each field-based method reassigns its connection string, opens it, and
    ''' disposes it in the Finally block, whether the call succeeded or failed.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    ''' <summary>
    ''' Shared command. Field-based methods overwrite CommandText and clear Parameters before
    ''' binding, because OleDb matches values to ? marks by position and a leftover value would
    ''' shift every later one.
    ''' </summary>
    Private _oleDbCommand As New OleDbCommand
    Private _genFunction As New ClassDbFunctions
    ''' <summary>
    ''' Transaction used only by CancelDischargeRequest and DeleteDischargeEntry. Their Catch blocks
    ''' roll it back only when it is not Nothing.
    ''' </summary>
    Private _oleDbTrans As OleDbTransaction
    ''' <summary>
    ''' Result table shared by the read methods. Most call Load on it without creating a new table,
    ''' so the returned object is this same table, and the new rows sit alongside any rows loaded
    ''' into it earlier.
    ''' </summary>
    Private _dt As New DataTable
    ''' <summary>
    ''' SQL text built by the field-based methods. Each starts it with = before appending with +=,
    ''' and most reset it to an empty string after a successful read.
    ''' </summary>
    Private ssql As String = ""
#End Region

#Region "Get Patient Admission Details"

    ''' <summary>
    ''' Returns the admission row for one IP number together with patient, address, sponsor, bed,
    ''' ward, room category, reason, occupation, region and salutation data. Every join except
    ''' PATIENT is an Oracle outer join (+), so a missing lookup leaves its columns null instead of
    ''' dropping the admission.
    ''' </summary>
    Public Function GetAdmissionDetails(ByVal IpNo As String) As DataTable
        Try
            ' Reassigned on every call, because the same connection object is disposed in Finally
            ' at the end of each call.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " SELECT  "
            ' to_char returns dates as text rather than DateTime values. The hh mask is the
            ' 12-hour clock and the AM mask prints AM or PM, giving text shaped like dd/mm/yyyy
            ' 02:05:09 PM.
            ssql += "        to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy hh:mi:ss AM') AS IPD_DATE, IPADMISS.IPC_STATUS,"
            ssql += "        IPADMISS.PT_NO ,    "
            ssql += "        IPADMISS.SA_CODE ,      "
            ssql += "        IPADMISS.PTC_PTNAME ,    "
            ssql += "         ipc_guardian, IPC_GUARD_RECODE,ipc_mothername, "
            ssql += "        to_char(IPADMISS.PTD_DOB,'dd/mm/yyyy') PTD_DOB ,        "
            ssql += "        IPADMISS.PTN_YEARAGE ,      "
            ssql += "        IPADMISS.PTN_MONTHAGE ,    "
            ssql += "        IPADMISS.PTN_DAYAGE , IPADMISS.PTC_SEX ,'' nat,  "
            ssql += "       OCCUPATION.OCC_DESC,ipn_marriageage, "
            ssql += "        IPADMISS.PTC_LOADD1 ,   "
            ssql += "        IPADMISS.PTC_LOADD2 ,     "
            ssql += "        IPADMISS.PTC_LOADD3 ,        "
            ssql += "        IPADMISS.PTC_LOADD4 ,  "
            ssql += "        REGION.RGC_DESC ,  "
            ssql += "        PATIENT.PTC_NATIONALITY ,  "
            ssql += "        ipadmiss.st_code,          "
            ssql += "        IPADMISS.PTC_LOPIN ,         "
            ssql += "        IPADMISS.PTC_LOPHONE ,       IPADMISS.ptc_mobile,   "
            ssql += "        ipc_pradd1,ipc_pradd2 ,ipc_pradd3,ipc_pradd4, "
            ssql += "        ipc_ptqualification,ipc_spousequalifiation, "
            ssql += "        IPADMISS.RE_CODE ,         "
            ssql += "        IPADMISS.PTC_RELATION , "
            ssql += "        IPADMISS.PT_CODE , "
            ssql += "        IPADMISS.cu_code , "
            ssql += "        ip_cardno,     "
            ssql += "        ipadmiss.IP_CUREF , "
            ssql += "        ip_refdate, "
            ssql += "        IPADMISS.PTC_TYPE , "
            ssql += "        BED.NS_code ,      "
            ssql += "        IPADMISS.BD_CODE ,         "
            ' Scalar subquery that returns the admitting doctor's code only when DOCTOR_MULTI
            ' marks that doctor active (DOC_STATUS 'Y') for the hospital code bound to the first ?
            ' mark. Otherwise DO_CODE comes back null even though IPADMISS holds a code.
            ssql += " (SELECT DOCTOR.DO_CODE FROM DOCTOR,DOCTOR_MULTI WHERE DOCTOR.DO_CODE=IPADMISS.DO_CODE "
            ssql += " AND DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE "
            ssql += " AND DOCTOR_MULTI.DOC_STATUS ='Y'"
            ssql += "   AND      DOCTOR_MULTI.MH_CODE =? "
            ssql += "  )DO_CODE, "
            ssql += "        IPADMISS.PTC_REFDOCTOR , "
            ssql += "        IPADMISS.RS_CODE ,           "
            ssql += "        ipadmiss.IP_REMARKS ,       "
            ssql += "        IPADMISS.IP_NO ,         "
            ssql += "        IPADMISS.US_CODE ,          "
            ssql += "        to_char(IPADMISS.IPD_DISC,'dd/mm/yyyy hh:mi:ss AM') AS IPD_DISC ,   "
            ssql += "        IPADMISS.IPC_STATUS ,        "
            ssql += "        IPADMISS.RC_CODE   , "
            ssql += "        to_char(IPADMISS.dmd_date,'dd/mm/yyyy hh:mi:ss AM') AS dmd_date ,   "
            ssql += "        ipadmiss.dmc_slno  , "
            ssql += "        to_char(IPADMISS.ipd_part,'dd/mm/yyyy hh:mi:ss AM') AS ipd_part, "
            ssql += "        ipadmiss.DIS_USCODE,'' ipnumber,IPADMISS.sc_code,ipc_icdcode, INS_SLNO    , "
            ' nvl maps a null INS_SLNO to '0', and decode then gives 'N' for '0' and 'Y' for
            ' anything else. For example, INS_SLNO '57' yields 'Y' and a null yields 'N'.
            ssql += "        decode(nvl(ipadmiss.INS_SLNO,'0'),'0','N','Y') insurance    , "
            ssql += "        IP_STAY,IPADMISS.IPC_INSCLAIM,ipc_empcode,'N' staffcredit, "
            ssql += "        nvl(IPC_RECAL,'N') IPC_RECAL, "
            ssql += "        ipc_inspprovalcode,pk_code ,"
            ssql += "        to_char(pk_stdate,'dd/mm/yyyy') pk_stdate ,"
            ssql += "        to_char(pk_addedon,'dd/mm/yyyy') pk_addedon,"
            ssql += "        pk_addedby, SALUTATION.SAC_DESC, "
            ssql += "        Nvl(ipc_copayded_split,'N')ipc_copayded_split,IPC_MHCODE,0 currfield ,"
            ssql += "        NVL(PATIENT.PTC_MLC,'N')PTC_MLC , "
            ' Same active-doctor filter as the DO_CODE subquery, bound to the second ? mark, so
            ' DOC_NAME and DO_CODE are null together when the doctor is not active for this
            ' hospital.
            ssql += " (SELECT DOCTOR.DOC_NAME FROM DOCTOR,DOCTOR_MULTI WHERE DOCTOR.DO_CODE=IPADMISS.DO_CODE "
            ssql += " AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
            ssql += "  AND DOCTOR_MULTI.DOC_STATUS ='Y' "
            ssql += "   AND DOCTOR_MULTI.MH_CODE =? "
            ssql += "  )DOC_NAME, "
            ssql += "        nvl(patient.ptc_pttype,'NO')ptc_pttype, IPC_ADMITTYPCODE,"
            ssql += "        IPADMISS.RL_CODE, IPC_DIAGNOSIS, IPADMISS.PTC_LOPIN, ADMNREASON.RSC_DESC, "
            ssql += "        ipadmiss.RG_CODE,IPC_FATHERNAME,ipc_mlc,IPADMISS.IPC_INHOUSE, "
            ssql += "        IPADMISS.MS_CODE,BED.BDC_NO,NURSTATION.NSC_DESC,ROOMCATEGORY.RCC_DESC,IPADMISS.IPC_CUSTAPPROVALNO,to_char(IPADMISS.IPD_CUSTAPPROVALDT , 'dd/MM/yyyy') IPD_CUSTAPPROVALDT "
            ssql += "FROM IPADMISS ,PATIENT,SALUTATION,DOCTOR,BED,NURSTATION,ROOMCATEGORY,ADMNREASON,OCCUPATION,REGION "
            ssql += "WHERE  "
            ssql += "PATIENT.PT_NO=IPADMISS.PT_NO AND PATIENT.RG_CODE = REGION.RG_CODE(+) AND IPADMISS.SA_CODE=SALUTATION.SA_CODE(+) AND IPADMISS.DO_CODE=DOCTOR.DO_CODE(+) and "
            ssql += "IPADMISS.BD_CODE=BED.BD_CODE(+) AND "
            ssql += "BED.NS_CODE=NURSTATION.NS_CODE(+) AND "
            ssql += "IPADMISS.RC_CODE=ROOMCATEGORY.RC_CODE(+) AND "
            ssql += "IPADMISS.RS_CODE=ADMNREASON.RS_CODE(+) AND "
            ssql += " IPADMISS.OC_CODE = OCCUPATION.OC_CODE(+) AND "
            ' The IP number is the last ? mark in the statement, so it must be the third parameter
            ' added.
            ssql += "( IPADMISS.IP_NO = ?  )   "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            ' The two session HoCode values fill the two doctor subqueries in text order. OleDb
            ' ignores the "?" names and binds by position. If the session holds no HoCode,
            ' ToString throws and the method ends in the Catch block.
            _oleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            _oleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            ' If replaces a null IpNo with an empty string, so a null argument never reaches
            ' AddWithValue; every bind in this class follows the same pattern.
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            ' Logs the class, method, message and current request URL, so this path relies on
            ' HttpContext.Current being present. There is no Return in this block, so after
            ' Finally the function hands Nothing to the caller.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            ' Finally also runs after the Return above, so a successful call disposes the shared
            ' connection and command too.
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending PHARMACY REQUISITION DETAILS"

    ''' <summary>
    ''' Lists the pharmacy requisitions of one IP number that are not cancelled with 'C' and still
    ''' have at least one detail line whose Drc_Mark is null or 'N'.
    ''' </summary>
    Public Function GetPendingPharmacyRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = "Select Patdrgreqmst.Dr_Slno, "
            ssql += "To_Char(Patdrgreqmst.Drd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,"
            ' Bmc_Slno1 is the billing serial with null replaced by '0'. It is a separate column
            ' from the Bmc_Slno display label built next.
            ssql += "Nvl(Patdrgreqmst.Bmc_Slno,'0') Bmc_Slno1,"
            ssql += "( Nvl(Patdrgreqmst.Dr_Slno,'0')"
            ssql += "|| '  -  '"
            ' Bmc_Slno is a display label: the serial, two spaces, a dash, two spaces, then the
            ' first 16 of the 19 date characters, which drops the seconds. Oracle reads a SUBSTR
            ' start of 0 as 1. For example, serial 812 gives '812  -  dd/mm/yyyy hh:mi'.
            ssql += "|| Substr( (To_Char(Patdrgreqmst.Drd_Date,'dd/mm/yyyy hh:mi:ss') ),0,16) ) Bmc_Slno,"
            ssql += "Nvl(Patdrgreqmst.Drc_Cancel,'N') Drc_Cancel,"
            ssql += "Patdrgreqmst.Ph_Code,"
            ssql += "Patdrgreqmst.Ou_Code "
            ssql += "From Patdrgreqmst "
            ' nvl makes a null Drc_Cancel count as not cancelled. Only 'C' is excluded, so any
            ' other value, such as 'Y', stays in this pending list.
            ssql += "Where Nvl(Patdrgreqmst.Drc_Cancel,'N') <> 'C' "
            ssql += "And Patdrgreqmst.Dr_Slno In (Select Patdrgreqdet.Dr_Slno From Patdrgreqdet,Patdrgreqmst "
            ssql += "Where Patdrgreqdet.Dr_Slno = Patdrgreqmst.Dr_Slno "
            ssql += "And Nvl(Patdrgreqdet.Drc_Mark,'N') = 'N' "
            ssql += "And Patdrgreqmst.Ip_No = ?) "
            ssql += "And Patdrgreqmst.Ip_No = ? "
            ssql += "Order By Patdrgreqmst.Dr_Slno Asc"

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            ' Two identical binds: the first fills the Ip_No inside the IN subquery, the second
            ' fills the outer filter.
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Completed PHARMACY REQUISITION DETAILS"

    ''' <summary>
    ''' Lists requisitions with Drc_Cancel null that have no detail line left with Drc_Mark null or
    ''' 'N'. A requisition with Drc_Cancel 'Y' is excluded here even when every line is marked.
    ''' </summary>
    Public Function GetCompletedPharmacyRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = "Select Patdrgreqmst.Dr_Slno, "
            ssql += "To_Char(Patdrgreqmst.Drd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,"
            ssql += "Nvl(Patdrgreqmst.Bmc_Slno,'0') Bmc_Slno1,"
            ssql += "( Nvl(Patdrgreqmst.Dr_Slno,'0')"
            ssql += "|| '  -  '"
            ssql += "|| Substr( (To_Char(Patdrgreqmst.Drd_Date,'dd/mm/yyyy hh:mi:ss') ),0,16) ) Bmc_Slno,"
            ssql += "Nvl(Patdrgreqmst.Drc_Cancel,'N') Drc_Cancel,"
            ssql += "Patdrgreqmst.Ph_Code,"
            ssql += "Patdrgreqmst.Ou_Code "
            ssql += "From Patdrgreqmst "
            ssql += "Where Patdrgreqmst.Drc_Cancel Is Null "
            ' NOT IN removes every requisition of this IP number that the pending query's subquery
            ' would return, so the two lists do not overlap.
            ssql += "And Patdrgreqmst.Dr_Slno Not In (Select Patdrgreqdet.Dr_Slno From Patdrgreqdet,Patdrgreqmst "
            ssql += "Where Patdrgreqdet.Dr_Slno = Patdrgreqmst.Dr_Slno "
            ssql += "And Nvl(Patdrgreqdet.Drc_Mark,'N') = 'N' "
            ssql += "And Patdrgreqmst.Ip_No = ?) "
            ssql += "And Patdrgreqmst.Ip_No = ? "
            ssql += "Order By Patdrgreqmst.Dr_Slno Asc"

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            ' Unlike the neighbouring read methods, this one replaces _dt first, so the returned
            ' table holds only this query's rows.
            _dt = New DataTable
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Cancelled PHARMACY REQUISITION DETAILS"

    Public Function GetCancelledPharmacyRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = "  select PATDRGREQMST.DR_SLNO, to_char(PATDRGREQMST.DRD_DATE,'dd/mm/yyyy hh:mi:ss AM') DRD_DATE, nvl(PATDRGREQMST.BMC_SLNO,'0') bmc_slno1 "
            ssql += " ,(nvl(PATDRGREQMST.DR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATDRGREQMST.DRD_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno, "
            ssql += "  nvl(PATDRGREQMST.DRC_CANCEL,'N') DRC_CANCEL, PATDRGREQMST.PH_CODE,PATDRGREQMST.ou_CODE "
            ' Only DRC_CANCEL exactly 'C' qualifies, which is the value CancelDischargeRequest
            ' writes for a pharmacy requisition. Null and other values are left out.
            ssql += "   from PATDRGREQMST  where  PATDRGREQMST.DRC_CANCEL  ='C' and PATDRGREQMST.IP_NO=?  "
            ssql += "order by  PATDRGREQMST.DR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending PROCEDURE REQUISITION DETAILS"

    ''' <summary>
    ''' Pending procedure requisitions: PRC_CANCEL null or 'N' and no billing serial, meaning
    ''' BMC_SLNO is null or '0'.
    ''' </summary>
    Public Function GetPendingProcedureRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select PATPROCDREQMST.PR_SLNO,to_char(PATPROCDREQMST.PRD_DATE,'dd/mm/yyyy hh:mi:ss AM') PRD_DATE, "
            ssql += "nvl(PATPROCDREQMST.BMC_SLNO,'0') bmc_slno1, (nvl(PATPROCDREQMST.PR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATPROCDREQMST.PRD_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno, "
            ssql += "nvl(PATPROCDREQMST.PRC_CANCEL,'N') PRC_CANCEL,PATPROCDREQMST.OU_CODE "
            ' A single bind fills this ? mark; the status and billing conditions that follow use
            ' no parameters.
            ssql += "from PATPROCDREQMST where PATPROCDREQMST.IP_NO = ? "
            ssql += "and  NVL(PATPROCDREQMST.PRC_CANCEL,'N') = 'N' "
            ssql += "AND NVL(PATPROCDREQMST.BMC_SLNO,'0') = '0'   "
            ssql += "order by  PATPROCDREQMST.BMC_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Completed PROCEDURE REQUISITION DETAILS"

    ''' <summary>
    ''' Completed procedure requisitions: a billing serial other than '0' and a status other than
    ''' 'C'.
    ''' </summary>
    Public Function GetCompletedProcedureRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select PATPROCDREQMST.PR_SLNO,to_char(PATPROCDREQMST.PRD_DATE,'dd/mm/yyyy hh:mi:ss AM') PRD_DATE, "
            ssql += "nvl(PATPROCDREQMST.BMC_SLNO,'0') bmc_slno1, (nvl(PATPROCDREQMST.PR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATPROCDREQMST.PRD_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno, "
            ssql += "nvl(PATPROCDREQMST.PRC_CANCEL,'N') PRC_CANCEL,PATPROCDREQMST.OU_CODE "
            ssql += "from PATPROCDREQMST where PATPROCDREQMST.IP_NO = ? "
            ssql += "and  NVL(PATPROCDREQMST.PRC_CANCEL,'N') <> 'C' "
            ' A requisition cancelled with 'Y' still appears here once it has a billing serial.
            ' CancelDischargeRequest writes 'Y' when some of its lines were already billed.
            ssql += "AND NVL(BMC_SLNO,'0' ) <> '0'  "
            ssql += "order by  PATPROCDREQMST.PR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Cancelled PROCEDURE REQUISITION DETAILS"

    ''' <summary>
    ''' Cancelled procedure requisitions for one IP number, ordered by requisition serial.
    ''' </summary>
    Public Function GetCancelledProcedureRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select PATPROCDREQMST.PR_SLNO,to_char(PATPROCDREQMST.PRD_DATE,'dd/mm/yyyy hh:mi:ss AM') PRD_DATE, "
            ssql += "nvl(PATPROCDREQMST.BMC_SLNO,'0') bmc_slno1, (nvl(PATPROCDREQMST.PR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATPROCDREQMST.PRD_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno, "
            ssql += "nvl(PATPROCDREQMST.PRC_CANCEL,'N') PRC_CANCEL,PATPROCDREQMST.OU_CODE "
            ssql += "from PATPROCDREQMST where PATPROCDREQMST.IP_NO=? "
            ' Takes every 'C' row plus 'Y' rows that are still unbilled. Together with the
            ' completed query this splits 'Y' rows by billing serial: billed rows are listed as
            ' completed, unbilled rows as cancelled.
            ssql += "And  ( Patprocdreqmst.Prc_Cancel = 'C' Or (Nvl(Patprocdreqmst.Prc_Cancel,'N') = 'Y' And Nvl(Bmc_Slno,'0') = '0')) "
            ssql += "order by  PATPROCDREQMST.PR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Requested SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Surgery requests of one IP number with RQ_STATUS 'R', ordered by serial, with the same
    ''' serial-and-date label layout the pharmacy and procedure lists use.
    ''' </summary>
    Public Function GetPendingRequestedSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,  "
            ssql += "PATSURREQMAST.SR_CODE,  "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,  "
            ssql += "PATSURREQMAST.RQ_DOCODE,  "
            ssql += "PATSURREQMAST.RQ_STATUS,  "
            ' Here bmc_slno1 holds the request's own serial taken from SR_SLNO, not a billing
            ' number. The bmc_slno label is built from SR_SLNO and RQ_DATE with the same
            ' 16-character cut.
            ssql += "PATSURREQMAST.SRC_PRIORITY, PATSURREQMAST.SR_SLNO , nvl(PATSURREQMAST.SR_SLNO,'0') bmc_slno1, (nvl(PATSURREQMAST.SR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATSURREQMAST.RQ_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno "
            ssql += "from PATSURREQMAST  "
            ssql += "where PATSURREQMAST.RQ_STATUS ='R'  and PATSURREQMAST.IP_NO=?   "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Acknoledged SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Surgery requests with RQ_STATUS 'A'. Unlike the 'R' list, this query returns no bmc_slno1
    ''' column.
    ''' </summary>
    Public Function GetPendingAcknoledgedSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,  "
            ssql += "PATSURREQMAST.SR_CODE,  "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,  "
            ssql += "PATSURREQMAST.RQ_DOCODE,  "
            ssql += "PATSURREQMAST.RQ_STATUS,  "
            ssql += "PATSURREQMAST.SRC_PRIORITY, PATSURREQMAST.SR_SLNO , (nvl(PATSURREQMAST.SR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATSURREQMAST.RQ_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno "
            ssql += "from PATSURREQMAST  "
            ssql += "where PATSURREQMAST.RQ_STATUS ='A'  and PATSURREQMAST.IP_NO=?   "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending SCHEDULED SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Surgery requests with RQ_STATUS 'S', together with the cancel flag of their theatre booking.
    ''' </summary>
    Public Function GetPendingScheduledSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,  "
            ssql += "PATSURREQMAST.SR_CODE,  "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,  "
            ssql += "PATSURREQMAST.RQ_DOCODE,  "
            ssql += "PATSURREQMAST.RQ_STATUS,  "
            ssql += "PATSURREQMAST.SRC_PRIORITY, PATSURREQMAST.SR_SLNO , (nvl(PATSURREQMAST.SR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATSURREQMAST.RQ_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno,nvl(THEATBOOK.TB_CANCEL,'N') TB_CANCEL "
            ssql += "from PATSURREQMAST,THEATBOOK  "
            ' Outer join to THEATBOOK: a request with no booking still appears, with TB_CANCEL
            ' reported as 'N' by the nvl, and a request with two bookings appears twice, once per
            ' booking.
            ssql += "where PATSURREQMAST.SR_SLNO =THEATBOOK.SR_SLNO(+)  AND PATSURREQMAST.RQ_STATUS ='S'  and PATSURREQMAST.IP_NO=?   "
            ssql += " order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Completed SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Surgery requests of one IP number whose status is 'P'.
    ''' </summary>
    Public Function GetCompletedSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,  "
            ssql += "PATSURREQMAST.SR_CODE,  "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,  "
            ssql += "PATSURREQMAST.RQ_DOCODE,  "
            ssql += "PATSURREQMAST.RQ_STATUS,  "
            ssql += "PATSURREQMAST.SRC_PRIORITY, PATSURREQMAST.SR_SLNO , (nvl(PATSURREQMAST.SR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATSURREQMAST.RQ_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno "
            ssql += "from PATSURREQMAST  "
            ' The nvl to 'N' only affects null, which could never equal 'P', so the filter keeps
            ' the same rows as a plain comparison would.
            ssql += "where NVL(PATSURREQMAST.RQ_STATUS,'N') = 'P'  and PATSURREQMAST.IP_NO=?   "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Cancelled SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Surgery requests with RQ_STATUS 'C'.
    ''' </summary>
    Public Function GetCancelledSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,  "
            ssql += "PATSURREQMAST.SR_CODE,  "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,  "
            ssql += "PATSURREQMAST.RQ_DOCODE,  "
            ssql += "PATSURREQMAST.RQ_STATUS,  "
            ssql += "PATSURREQMAST.SRC_PRIORITY, PATSURREQMAST.SR_SLNO , (nvl(PATSURREQMAST.SR_SLNO,'0')  || '  -  ' || SUBSTR((to_char(PATSURREQMAST.RQ_DATE, 'dd/mm/yyyy hh:mi:ss')),0,16))   bmc_slno "
            ssql += "from PATSURREQMAST  "
            ' 'C' is the status CancelDischargeRequest writes for the 'SrReq', 'Srack' and 'Srsch'
            ' cases, so requests cancelled from discharge entry show up here.
            ssql += "where PATSURREQMAST.RQ_STATUS ='C'  and PATSURREQMAST.IP_NO=?   "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Billed Status IF ,YES  DISCHARGE "

    ''' <summary>
    ''' Returns the text result of the database function chk_patientop_billstatus for a patient
    ''' number, or an empty string after logging an error. The locals shadow the class fields, so
    ''' this call neither uses nor disposes the shared connection and command.
    ''' </summary>
    Public Function GetBilledStatus(ByVal ptno As String) As String
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim ssql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' Selecting the function from dual yields one row with one column, which ExecuteScalar
            ' returns.
            ssql = " select  chk_patientop_billstatus(?) from dual "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))

            ' CType converts the scalar to String for the caller. The bill status itself is
            ' decided entirely inside the database function.
            Dim cnt As String = CType(_oleDbCommand.ExecuteScalar, String)
            Return cnt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pharmacy Requisition Pending DETAILS"

    ''' <summary>
    ''' Returns each drug line of one pharmacy requisition, identified by DR_SLNO, with its bill
    ''' number, item name, quantity, pharmacy, user and outlet.
    ''' </summary>
    Public Function GetPharmacyRequisitionPendingDetails(ByVal drslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' distinct collapses lines whose formatted values all match into one row.
            ' Patdrgbilldet, users and outlet are outer-joined, so unbilled lines and unknown
            ' users or outlets still return rows.
            ssql = " select distinct to_char(PATDRGREQMST.DRD_DATE,'dd/mm/yyyy hh:mi:ss AM') DRD_DATE,nvl((select distinct pbilldetl.bm_no from pbilldetl where "
            ' bmc_slno shows the bill number found in pbilldetl for this line's billing serial and
            ' item among non-cancelled bill rows. When none exists it shows 'Cancelled' if
            ' Drc_Mark is 'Y', and 'Not Billed' otherwise, including for a null mark.
            ssql += "bmc_slno=Patdrgbilldet.bmc_slno and it_code=Patdrgbilldet.IT_CODE And   Nvl(Bdc_Cancel,'N') = 'N'),Decode(Patdrgreqdet.Drc_Mark,'Y','Cancelled','Not Billed')) bmc_slno, "
            ssql += "(select meddesc.ITC_DESC from meddesc where it_code=PATDRGREQDET.it_code )medname, "
            ssql += "PATDRGREQDET.IT_CODE, nvl((select Sum(Pbilldetl.Bdn_Qty) from pbilldetl where "
            ' Drn_Qty is the billed quantity when a non-cancelled bill row exists, otherwise the
            ' requested quantity, or 0 if that is null. For example, 10 requested with bill rows
            ' of 4 and 3 shows 7; with no such row the sum is null and 10 is shown.
            ssql += "bmc_slno=Patdrgbilldet.bmc_slno and it_code=Patdrgbilldet.IT_CODE And Nvl(Bdc_Cancel,'N') = 'N'),Nvl(PATDRGREQDET.Drn_Qty,0)) Drn_Qty, "
            ssql += "(select PHC_NAME from pharmacy where ph_code=PATDRGREQMST.PH_CODE) phname ,drc_cancel,USC_NAME, "
            ssql += "OUC_DESC "
            ssql += "from PATDRGREQMST,PATDRGREQDET,Patdrgbilldet,users,outlet  "
            ssql += "where PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO  "
            ssql += "And   Patdrgreqdet.Dr_Slno = Patdrgbilldet.Dr_Slno(+) "
            ssql += "And   Patdrgreqdet.It_Code = Patdrgbilldet.It_Code(+) "
            ssql += "and PATDRGREQMST.us_code=users.us_code(+) "
            ssql += "and PATDRGREQMST.ou_code=outlet.ou_code(+) "
            ssql += "and PATDRGREQMST.DR_SLNO = ?  "
            ssql += "order by  PATDRGREQMST.DR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(drslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Procedure Requisition Pending DETAILS"

    ''' <summary>
    ''' Returns each procedure line of one requisition, identified by PR_SLNO, with its bill number,
    ''' description, requested quantity, billing counter, user and outlet.
    ''' </summary>
    Public Function GetProcedureRequisitionPendingDetails(ByVal prslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select distinct to_char(PATPROCDREQMST.PRD_DATE,'dd/mm/yyyy hh:mi:ss AM') PRD_DATE,nvl((select distinct billdetl.bm_no from billdetl where "
            ' The bill number comes from billdetl, matched on the line's billing serial and
            ' procedure code. It falls back to 'Not Billed' and, unlike the pharmacy query, has no
            ' 'Cancelled' case.
            ssql += "bmc_slno=PATPROCDREQDET.bmc_slno and pd_code=PATPROCDREQDET.PD_CODE),'Not Billed') bmc_slno, "
            ssql += "(select PRODESCRIPTION.PDC_DESC from PRODESCRIPTION where PD_CODE=PATPROCDREQDET.PD_CODE)medname, "
            ssql += "PATPROCDREQDET.PD_CODE,PATPROCDREQDET.PRN_QTY, "
            ' phname here is the BILLCOUNTER description whose OU_CODE equals the requisition's
            ' LB_CODE, using the same alias as the pharmacy query.
            ssql += "(select BILLCOUNTER.BCC_DESC from BILLCOUNTER where BILLCOUNTER.OU_CODE=PATPROCDREQMST.LB_CODE "
            ssql += ") phname ,PATPROCDREQMST.PRC_CANCEL,USC_NAME,OUC_DESC "
            ssql += "from PATPROCDREQMST,PATPROCDREQDET,users,outlet  "
            ssql += "where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO  "
            ssql += "and PATPROCDREQMST.us_code=users.us_code(+) "
            ssql += "and PATPROCDREQMST.ou_code=outlet.ou_code(+) "
            ssql += "and PATPROCDREQMST.PR_SLNO = ?  "
            ssql += "order by  PATPROCDREQMST.PR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(prslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Completed Requested SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Returns the request row of one surgery serial with outlet, user, surgery name and requesting
    ''' doctor.
    ''' </summary>
    Public Function GetCompletedSurgeryRequisitionRequestedDetails(ByVal srslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select  to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,PATSURREQMAST.SR_CODE, "
            ssql += " to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,PATSURREQMAST.RQ_DOCODE, "
            ' SRC_DESC falls back to the free-text PRC_SURGERYNAME when SR_CODE has no surmast
            ' entry, because the outer join then leaves surmast.SRC_DESC null.
            ssql += "PATSURREQMAST.RQ_STATUS,PATSURREQMAST.SRC_PRIORITY,OUC_DESC,USC_NAME,nvl(surmast.SRC_DESC,PATSURREQMAST.PRC_SURGERYNAME) SRC_DESC , "
            ssql += "DOC_NAME  "
            ssql += "from PATSURREQMAST,users,outlet,surmast,Doctor "
            ssql += "where PATSURREQMAST.US_CODE=users.US_CODE(+) "
            ' outlet and Doctor are inner joins, so a request whose outlet or requesting doctor
            ' code has no match returns no row. The users and surmast joins are outer.
            ssql += "and PATSURREQMAST.ou_CODE=outlet.OU_CODE "
            ssql += "and PATSURREQMAST.SR_CODE =surmast.SR_CODE(+) "
            ssql += "and PATSURREQMAST.RQ_DOCODE=doctor.do_code "
            ssql += "and PATSURREQMAST.SR_SLNO=? "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(srslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Completed SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Returns the performed-surgery records reached through request, theatre booking and
    ''' PATSURGERY. SR_CODE is selected from both PATSURGERY and PATSURREQMAST, so the result lists
    ''' that column twice.
    ''' </summary>
    Public Function GetCompletedSurgeryRequisitionSurgeryDetails(ByVal srslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ' This assigns ssql anew, so a statement left in it by another method is dropped.
            ssql = "select to_char(PATSURGERY.SRD_DATE,'dd/mm/yyyy hh:mi:ss AM') SRD_DATE,PATSURGERY.SRN_HOURS,PATSURGERY.SRC_CHDOCODE, "
            ssql += "PATSURGERY.TH_CODE,surmast.SRC_DESC,PATSURGERY.SR_CODE,PATSURREQMAST.SR_CODE , "
            ssql += "THEATRE.THC_DESC,DOC_NAME,PATSURGERY.SRC_CANCEL "
            ssql += "from PATSURREQMAST,THEATBOOK,surmast,THEATRE,doctor,PATSURGERY  "
            ' Every join here is inner, so a request with no booking, no surgery row, or an
            ' unknown theatre, surgery code or chief doctor returns nothing.
            ssql += "where PATSURREQMAST.SR_SLNO=THEATBOOK.SR_SLNO "
            ssql += "and THEATBOOK.TB_SLNO=PATSURGERY.TB_SLNO "
            ssql += "and PATSURGERY.sr_code=surmast.sr_code "
            ssql += "and PATSURGERY.TH_CODE=THEATRE.TH_CODE "
            ssql += "and PATSURGERY.SRC_CHDOCODE=doctor.do_code "
            ssql += "and PATSURREQMAST.SR_SLNO=?  "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(srslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Requested SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Runs the same statement as GetCompletedSurgeryRequisitionRequestedDetails for one surgery
    ''' serial, so it has the same inner-join limits on outlet and doctor.
    ''' </summary>
    Public Function GetRequestedSurgeryRequisitionSurgeryDetails(ByVal srslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ' This assigns ssql anew, so a statement left in it by another method is dropped.
            ssql = "select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,PATSURREQMAST.SR_CODE, "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,PATSURREQMAST.RQ_DOCODE, "
            ssql += "PATSURREQMAST.RQ_STATUS,PATSURREQMAST.SRC_PRIORITY,OUC_DESC,USC_NAME,nvl(surmast.SRC_DESC,PATSURREQMAST.PRC_SURGERYNAME) SRC_DESC , "
            ssql += "DOC_NAME  "
            ssql += "from PATSURREQMAST,users,outlet,surmast,Doctor "
            ssql += "where PATSURREQMAST.US_CODE=users.US_CODE(+) "
            ssql += "and PATSURREQMAST.ou_CODE=outlet.OU_CODE "
            ssql += "and PATSURREQMAST.SR_CODE =surmast.SR_CODE(+) "
            ssql += "and PATSURREQMAST.RQ_DOCODE=doctor.do_code "
            ssql += "and PATSURREQMAST.SR_SLNO=?  "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(srslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Scheduled SURGERY REQUISITION DETAILS"

    ''' <summary>
    ''' Returns the theatre bookings of one surgery request with theatre, surgery and doctor names.
    ''' Cancelled bookings are included and flagged by TB_CANCEL.
    ''' </summary>
    Public Function GetScheduledSurgeryRequisitionSurgeryDetails(ByVal srslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = " select THEATBOOK.TH_CODE,to_char(THEATBOOK.TBD_DATE,'dd/mm/yyyy hh:mi:ss AM') TBD_DATE, "
            ssql += "surmast.SRC_DESC,THEATBOOK.DO_CODE,to_char(THEATBOOK.BKD_DATE,'dd/mm/yyyy hh:mi:ss AM') BKD_DATE,to_char(THEATBOOK.TBD_ENDDATE,'dd/mm/yyyy hh:mi:ss AM') TBD_ENDDATE, "
            ssql += "THEATBOOK.BK_STATUS,THEATBOOK.SR_CODE,PATSURREQMAST.SR_CODE ,THEATRE.THC_DESC,DOC_NAME, "
            ssql += "THEATBOOK.TB_CANCEL "
            ssql += "from PATSURREQMAST,THEATBOOK,surmast,THEATRE,doctor  "
            ' All joins are inner, so bookings with an unknown surgery code, theatre or doctor are
            ' left out.
            ssql += "where PATSURREQMAST.SR_SLNO=THEATBOOK.SR_SLNO "
            ssql += "and THEATBOOK.sr_code=surmast.sr_code "
            ssql += "and THEATBOOK.TH_CODE=THEATRE.TH_CODE "
            ssql += "and THEATBOOK.DO_CODE=doctor.do_code "
            ssql += "and PATSURREQMAST.SR_SLNO=? "
            ssql += "order by  PATSURREQMAST.SR_SLNO asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(srslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Pharmacy Request DETAILS"

    ''' <summary>
    ''' Runs the same statement as GetPendingPharmacyRequisitionDetails, including the two IpNo
    ''' binds for the subquery and the outer filter.
    ''' </summary>
    Public Function GetPendingPharmacyRequestDetails(ByVal ipno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = "Select Patdrgreqmst.Dr_Slno, "
            ssql += "To_Char(Patdrgreqmst.Drd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,"
            ssql += "Nvl(Patdrgreqmst.Bmc_Slno,'0') Bmc_Slno1,"
            ssql += "( Nvl(Patdrgreqmst.Dr_Slno,'0')"
            ssql += "|| '  -  '"
            ssql += "|| Substr( (To_Char(Patdrgreqmst.Drd_Date,'dd/mm/yyyy hh:mi:ss') ),0,16) ) Bmc_Slno,"
            ssql += "Nvl(Patdrgreqmst.Drc_Cancel,'N') Drc_Cancel,"
            ssql += "Patdrgreqmst.Ph_Code,"
            ssql += "Patdrgreqmst.Ou_Code "
            ssql += "From Patdrgreqmst "
            ssql += "Where Nvl(Patdrgreqmst.Drc_Cancel,'N') <> 'C' "
            ssql += "And Patdrgreqmst.Dr_Slno In (Select Patdrgreqdet.Dr_Slno From Patdrgreqdet,Patdrgreqmst "
            ssql += "Where Patdrgreqdet.Dr_Slno = Patdrgreqmst.Dr_Slno "
            ssql += "And Nvl(Patdrgreqdet.Drc_Mark,'N') = 'N' "
            ssql += "And Patdrgreqmst.Ip_No = ?) "
            ssql += "And Patdrgreqmst.Ip_No = ? "
            ssql += "Order By Patdrgreqmst.Dr_Slno Asc "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Procedure Request DETAILS"

    ''' <summary>
    ''' Same filter as GetPendingProcedureRequisitionDetails, but bmc_slno here is the raw billing
    ''' serial rather than the display label, and no ORDER BY is applied.
    ''' </summary>
    Public Function GetPendingProcedureRequestDetails(ByVal ipno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select PATPROCDREQMST.PR_SLNO,to_char(PATPROCDREQMST.PRD_DATE,'dd/mm/yyyy hh:mi:ss AM') PRD_DATE, "
            ssql += "nvl(PATPROCDREQMST.BMC_SLNO,'0') bmc_slno, "
            ssql += "nvl(PATPROCDREQMST.PRC_CANCEL,'N') PRC_CANCEL,PATPROCDREQMST.OU_CODE "
            ssql += "from PATPROCDREQMST where PATPROCDREQMST.IP_NO=? "
            ssql += "and  NVL(PATPROCDREQMST.PRC_CANCEL,'N') = 'N' "
            ' This condition keeps only unbilled rows, so the bmc_slno column is '0' in every
            ' returned row.
            ssql += "AND NVL(PATPROCDREQMST.BMC_SLNO,'0') = '0'   "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Surgery Request DETAILS"

    ''' <summary>
    ''' Returns the surgery requests of one IP number in status 'R', 'A' or 'S', each outer-joined
    ''' to its theatre bookings, without any ordering.
    ''' </summary>
    Public Function GetPendingSurgeryRequestDetails(ByVal ipno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,PATSURREQMAST.SR_CODE, "
            ssql += "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,PATSURREQMAST.RQ_DOCODE, "
            ssql += "PATSURREQMAST.RQ_STATUS,PATSURREQMAST.SRC_PRIORITY,PATSURREQMAST.SR_SLNO,nvl(THEATBOOK.TB_CANCEL,'N') TB_CANCEL "
            ssql += "from PATSURREQMAST,THEATBOOK "
            ' Because of the outer join, TB_CANCEL is 'N' when no booking exists, and a request
            ' with several bookings yields one row per booking.
            ssql += "where PATSURREQMAST.SR_SLNO =THEATBOOK.SR_SLNO(+)  and PATSURREQMAST.IP_NO=? and (RQ_STATUS='R' OR RQ_STATUS='A' OR RQ_STATUS='S') "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Cancel Discharge Request"
    ''' <summary>
    ''' Cancels one requisition in a single transaction. text picks the target: 'SrReq' or 'Srack'
    ''' for a surgery request, 'Srsch' for a scheduled surgery plus its booking, 'Pr' for a
    ''' procedure, 'Mr' for a pharmacy return, and any other value for a pharmacy requisition.
    ''' Returns True after commit; on failure it throws rather than returning False.
    ''' </summary>
    Public Function CancelDischargeRequest(ByVal Slno As String, ByVal text As String, ByVal UserId As String) As Boolean
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' The transaction starts after Open and is set on the command, because OleDb requires
            ' commands on a connection with a pending local transaction to carry that transaction.
            _oleDbTrans = _sqlCon.BeginTransaction
            _oleDbCommand.Transaction = _oleDbTrans
            Dim cancelcount As Integer
            ' 'SrReq' and 'Srack' only change the request status to 'C', which
            ' GetCancelledSurgeryRequisitionDetails then lists.
            If text = "SrReq" Or text = "Srack" Then
                ssql = "  update PATSURREQMAST set rq_status ='C' where sr_slno = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()
            ElseIf text = "Srsch" Then
                ssql = "  update PATSURREQMAST set rq_status ='C' where sr_slno = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()

                ' A scheduled surgery also has its THEATBOOK rows for the same serial set to
                ' TB_CANCEL 'Y', with a fixed remark and the cancelling user. Both updates commit
                ' or roll back together.
                ssql = "  update THEATBOOK set TB_CANCEL ='Y' , "
                ssql += " TBC_CANREMARKS = 'cancelled from discharge entry', "
                ' UserId is added before Slno because the ? mark for TBC_CANUSCODE precedes the
                ' one in the WHERE clause.
                ssql += "TBC_CANUSCODE = ? where sr_slno = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(UserId, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()
            ElseIf text = "Pr" Then

                cancelcount = 0
                ' Returns 1 when any line has a billed quantity above 0; otherwise there is no
                ' row.
                ssql = "Select 1 Cnt From Patprocdreqdet Where Patprocdreqdet.Pr_Slno = ? And Nvl(Patprocdreqdet.Prn_Billqty,0) > 0"
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                ' With no row, ExecuteScalar gives Nothing and CInt turns that into 0. Several
                ' billed lines still yield 1, because only the first row is read.
                cancelcount = CInt(_oleDbCommand.ExecuteScalar)

                ' With no billed line the requisition gets 'C'; with at least one billed line it
                ' gets 'Y'. The completed and cancelled procedure queries later split 'Y' rows by
                ' whether a billing serial exists.
                If cancelcount = 0 Then
                    ssql = "  update PATPROCDREQMST set PRC_CANCEL ='C',PRC_CANCELREASON = 'Cancelled from discharge entry' where pr_slno = ? "
                Else
                    ssql = "  update PATPROCDREQMST set PRC_CANCEL ='Y',PRC_CANCELREASON = 'Cancelled from discharge entry' where pr_slno = ? "
                End If
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()

                ' BALANCEQTY is the unbilled remainder: PRN_QTY minus PRN_BILLQTY, with a null
                ' billed quantity taken as 0 and a null result as 0. For example, 5 requested and
                ' 2 billed gives 3. Only lines with PAC_MARK null or 'N' are read.
                ssql = " SELECT PATPROCDREQDET.PR_SLNO,PATPROCDREQDET.PD_CODE,NVL(PATPROCDREQDET.PRN_QTY-NVL(PATPROCDREQDET.PRN_BILLQTY,0),0) AS BALANCEQTY, "
                ssql += " PATPROCDREQDET.PAC_MARK, PATPROCDREQDET.PRN_CANCELQTY,PATPROCDREQDET.PRC_CANCELUSCODE FROM PATPROCDREQDET "
                ssql += " WHERE NVL( PATPROCDREQDET.PAC_MARK,'N')='N' AND PATPROCDREQDET.PR_SLNO = ? "

                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                ' The rows go into a new table in _dt, so rows left by earlier reads are not
                ' included.
                _dt = New DataTable
                Using dr As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _dt.Load(dr)
                End Using
                If _dt.Rows.Count > 0 Then
                    ' The reader was closed by End Using above, so the same command can run one
                    ' update per unmarked line. Each line is marked 'Y' with its remainder as the
                    ' cancelled quantity.
                    For Each dr As DataRow In _dt.Rows
                        ssql = " UPDATE PATPROCDREQDET SET PAC_MARK = 'Y', PRN_CANCELQTY = ?,  "
                        ssql += " PRC_CANCELUSCODE = ? WHERE "
                        ssql += " PR_SLNO = ? AND PD_CODE = ? "
                        _oleDbCommand.CommandText = ssql
                        _oleDbCommand.Parameters.Clear()
                        ' Parameter order follows the ? marks: cancelled quantity, user, serial,
                        ' then procedure code.
                        _oleDbCommand.Parameters.AddWithValue("?", dr("BALANCEQTY"))
                        _oleDbCommand.Parameters.AddWithValue("?", If(UserId, ""))
                        _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                        _oleDbCommand.Parameters.AddWithValue("?", dr("PD_CODE"))
                        _oleDbCommand.ExecuteNonQuery()
                    Next
                End If

            ElseIf text = "Mr" Then
                ' A pharmacy return request is marked MRC_CANCEL 'Y', the value
                ' GetCancelledPharmacyRefundRequisitionDetails looks for. The next statement
                ' stamps the cancelling user on every detail row of the request.
                ssql = "  update MRETREQMAST set MRC_CANCEL ='Y',MRC_CANCELREASON = 'Cancelled from discharge entry' where MRQ_SLNO = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()

                ssql = "Update MRETREQDETL Set Mrc_Canceluscode = ? Where MRQ_SLNO = ?"
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(UserId, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()

            Else
                ' Any text value not handled above lands here. The master row is set to 'C', which
                ' the cancelled list reads and the pending list excludes, and the next statement
                ' records the user on every detail line.
                ssql = "  update PATDRGREQMST set DRC_CANCEL ='C',DRC_CANCELREASON = 'Cancelled from discharge entry' where dr_slno = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()

                ssql = "Update Patdrgreqdet Set Drc_Canceluscode = ? Where Dr_Slno = ?"
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(UserId, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(Slno, ""))
                _oleDbCommand.ExecuteNonQuery()
            End If

            ' Commit runs only after every statement of the chosen branch has succeeded. An
            ' exception before this point leaves all of the branch's writes to the rollback.
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True

        Catch ex As Exception
            ' _oleDbTrans is the class field, holding the transaction begun in this call once Open
            ' has succeeded.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers get a fixed message
            ' with the database error beneath it.
            Throw New Exception("Failed to Save Patient Discharge entry", ex)
        Finally
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "CheckingDuplicateSischargeEntry "

    ''' <summary>
    ''' Lists discharge bills of one hospital code that TRANSBLCKIPLOG has held for module 'IP' and
    ''' screen 'DBED' longer than two hours. Each row carries the patient, bill date, locking user,
    ''' machine and OS user.
    ''' </summary>
    Public Function CheckingDuplicateSischargeEntry(ByVal mhcode As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select dm_no,to_char(disbillmast.dmd_date,'dd/mm/yyyy hh:mi:ss AM') dmd_date,disbillmast.dmc_cacr,disbillmast.pt_no,PTC_PTNAME , "
            ssql += "to_char(TRD_DATE,'dd/mm/yyyy') TRD_DATE,USC_NAME,TRC_MACHINE,TRC_OSUSER "
            ssql += "from disbillmast,ipadmiss ,TRANSBLCKIPLOG,users "
            ssql += "where disbillmast.ip_no = IPADMISS.IP_NO and  "
            ' A bill is linked to its log entry through dmc_slno equal to trc_pkslno. users is an
            ' inner join, so an entry whose TRC_EDUSCODE matches no user is not returned.
            ssql += "disbillmast.dmc_slno =  trc_pkslno and "
            ssql += "users.us_code   =   TRC_EDUSCODE and ipadmiss.IPC_MHCODE =? and "
            ' ('2'/24) is two hours expressed as a fraction of a day, after Oracle converts the
            ' string to a number. For example, an entry logged at 09:00 qualifies only once
            ' sysdate passes 11:00.
            ssql += "trc_module='IP' and trc_screen='DBED' and trd_date + ('2'/24) < sysdate "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Billed Status IF ,YES  DISCHARGE "
    ''' <summary>
    ''' Calls chk_patientop_billstatus with three arguments, the patient number, a date and the
    ''' session hospital code, and returns the function's text when it is not empty.
    ''' </summary>
    Public Function GettingBilledStatus(ByVal ptno As String, ByVal PtDate As Date) As String
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _genFunction As New ClassDbFunctions
        Dim ssql As String = ""
        Dim IsPatBill As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' The date is sent as text formatted dd/MM/yyyy HH:mm:ss, a 24-hour format, and parsed
            ' by to_date with the matching hh24 mask, so the two formats must change together.
            ssql = " select chk_patientop_billstatus(?, to_date(?,'dd/MM/yyyy hh24:mi:ss'),?) from dual "

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            _oleDbCommand.Parameters.AddWithValue("?", _genFunction.GetDateString(PtDate, "dd/MM/yyyy HH:mm:ss"))
            ' HoCode is bound as the session object itself; If substitutes an empty string only
            ' when the session holds no value.
            _oleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            IsPatBill = _oleDbCommand.ExecuteScalar

            If IsPatBill <> "" Then
                Return IsPatBill
            End If
            _sqlCon.Close()
            ' Reached only when the function result is empty. VB converts the Boolean True to the
            ' string "True" for this String function. On an exception the method instead returns
            ' whatever IsPatBill held.
            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return IsPatBill
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the database function FIND_DISCHIPNO for a patient number. On error it
    ''' returns the empty string it started with.
    ''' </summary>
    Public Function GettingDischargeIpNo(ByVal ptno As String) As String
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _genFunction As New ClassDbFunctions
        Dim ssql As String = ""
        Dim DischargeIpNo As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select FIND_DISCHIPNO(?) from dual "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            ' Appending an empty string turns a Nothing result into text, so the empty check below
            ' catches the case where the function returned nothing.
            DischargeIpNo = _oleDbCommand.ExecuteScalar & ""
            _sqlCon.Close()
            If DischargeIpNo <> "" Then
                Return DischargeIpNo
            End If
            ' Also returned when FIND_DISCHIPNO yields null, so callers see "0" rather than an
            ' empty string in that case.
            Return "0"
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return DischargeIpNo
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Delete Discharge Entry "

    ''' <summary>
    ''' Reverses a discharge in one transaction. It sets the admission back to 'ADM', reopens bed
    ''' rows released with type 'D', deletes the death register entry and a pending housekeeping
    ''' request, and writes an APPLOG row. _Applog must be supplied: with the default Nothing,
    ''' reading its members throws and everything is rolled back.
    ''' </summary>
    Public Function DeleteDischargeEntry(ByVal Uscode As String, ByVal ipno As String, ByVal Slno As String, ByVal bdcode As String, mhcode As String, Optional ByVal ptno As String = "", Optional ByVal _Applog As ApplogDto = Nothing) As Boolean
        Try
            ' Cleared first, so that if a failure happens before this call's BeginTransaction, the
            ' Catch block finds Nothing instead of a transaction left in the field by an earlier
            ' call.
            _oleDbTrans = Nothing
            Dim _genFunction As New ClassDbFunctions
            Dim reqstatus As String = ""
            Dim reqno As String = ""
            Dim dr_slno As String = ""
            Dim cur_dateTime As New DataTable
            ' The housekeeping lookup runs on its own connection before the transaction starts. It
            ' returns Nothing on failure, which makes the Rows access throw and ends the method in
            ' Catch. Only the first row's status and number are used.
            _dt = GetCleaningStatus(ipno)
            If _dt.Rows.Count > 0 Then
                ' IIf turns a DBNull status or number into an empty string; otherwise the column
                ' value is converted to text.
                reqstatus = IIf(IsDBNull(_dt.Rows(0)("REQ_STATUS")), "", _dt.Rows(0)("REQ_STATUS"))
                reqno = IIf(IsDBNull(_dt.Rows(0)("REQ_NO")), "", _dt.Rows(0)("REQ_NO"))
            End If
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction
            _oleDbCommand.Transaction = _oleDbTrans

            ' The discharge date and discharging user are read before the update below clears
            ' IPD_DISC, because the APPLOG insert needs both. They are taken from row 0, so an IP
            ' number with no admission row throws there.
            ssql = "Select Ipd_Disc,Dis_Uscode From Ipadmiss Where Ip_No = ? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            ' cur_dateTime is a local table, kept apart from _dt, which this method later replaces
            ' with the GetRmallDetails result.
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                cur_dateTime.Load(reader)
            End Using

            ' Returns the admission to the admitted state by clearing the discharge date and
            ' status and setting IPC_CURSTATUS to 'ADM'.
            ssql = " UPDATE IPADMISS SET IPD_DISC = NULL, IPC_STATUS = '', IPC_CURSTATUS='ADM' WHERE IP_NO = ? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            _oleDbCommand.ExecuteNonQuery()

            ' GetRmallDetails reads on a separate connection outside this transaction, so it sees
            ' committed rows only. It returns Nothing on failure, which makes the Rows access
            ' throw and rolls back the transaction.
            _dt = GetRmallDetails(ipno)
            If _dt.Rows.Count > 0 Then
                For i = 0 To _dt.Rows.Count - 1
                    ' The WHERE clause also requires RMC_RELESETYPE 'D'. Rows returned because
                    ' their release type is null are matched by serial but left unchanged.
                    ssql = " UPDATE RMALL SET RMD_RELESEDATE = NULL, RMC_RELESETYPE = NULL WHERE RM_SLNO = ?  AND IP_NO = ? and RMC_RELESETYPE='D' "
                    _oleDbCommand.CommandText = ssql
                    _oleDbCommand.Parameters.Clear()
                    _oleDbCommand.Parameters.AddWithValue("?", _dt.Rows(i)("RM_SLNO"))
                    _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
                    _oleDbCommand.ExecuteNonQuery()
                Next

            End If

            ' ExecuteScalar returns the first matching death register serial, or Nothing when
            ' there is none. Appending "" turns Nothing into an empty string, so the delete is
            ' skipped.
            ssql = " select dr_slno from deathregmast where ip_no = ?  "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            dr_slno = _oleDbCommand.ExecuteScalar & ""

            If dr_slno <> "" Then
                ' Deletes by IP number and the serial just read. If several death rows existed,
                ' only the one whose serial was returned first is removed.
                ssql = " Delete from deathregmast where ip_no = ? and dr_slno = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
                _oleDbCommand.Parameters.AddWithValue("?", dr_slno)
                _oleDbCommand.ExecuteNonQuery()
            End If

            ' Only reqstatus = "P" decides this branch. A status of "P" already differs from "C",
            ' and the reqno test passes for every value, because no string equals both "0" and "".
            If reqstatus = "P" And Not reqstatus = "C" AndAlso (Not reqno = "0" Or Not reqno = "") Then
                ' The HK_CLEANINGSTATUS rows are deleted before the HK_CLEANING request row with
                ' the same number, both inside the transaction.
                ssql = " DELETE FROM HK_CLEANINGSTATUS WHERE REQ_NO =?  "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", reqno)
                _oleDbCommand.ExecuteNonQuery()
                ssql = " DELETE FROM HK_CLEANING WHERE REQ_NO =?  "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", reqno)
                _oleDbCommand.ExecuteNonQuery()
            End If
            ' The With block reads the fields of _Applog; a Nothing _Applog throws at the first
            ' member access and leads to the rollback.
            With _Applog
                ' APPLOG gets a fixed module 'IP', type 'DISCHARGE ENTRY' and action 'C', with
                ' null before and after values. The ten ? marks are filled in this order: document
                ' number, document date, patient, user, reason, creating user, hospital code,
                ' machine, OS user, source module.
                ssql = " INSERT INTO APPLOG (APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                ssql = ssql & "APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO,US_CODE,APC_REASON,"
                ssql = ssql & "CREATED_US_CODE,APC_MHCODE,APC_MACHINE,APC_OSUSER,APC_MODULEFROM)  "
                ssql = ssql & "VALUES ('IP',Sysdate,?,to_date(?,'dd/MM/yyyy'),"
                ssql = ssql & "'DISCHARGE ENTRY',NULL,'C',NULL,?,?,?,"
                ssql = ssql & "?,?,?,"
                ssql = ssql & "?,?)"
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", If(.APC_DOCNO, ""))
                ' The document date is the discharge date saved before the reset, formatted
                ' dd/MM/yyyy to match the to_date mask in the statement.
                _oleDbCommand.Parameters.AddWithValue("?", _genFunction.GetDateString(cur_dateTime.Rows(0)("Ipd_Disc"), "dd/MM/yyyy"))
                _oleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(Uscode, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(.APC_REASON, ""))
                ' CREATED_US_CODE receives the user who performed the original discharge, read
                ' before the reset, while US_CODE holds Uscode, the user undoing it.
                _oleDbCommand.Parameters.AddWithValue("?", cur_dateTime.Rows(0)("Dis_Uscode"))
                _oleDbCommand.Parameters.AddWithValue("?", If(.apc_mhcode, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(.APC_MACHINE, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(.APC_OSUSER, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(.APC_MODULEFROM, ""))
            End With

            ' OleDb uses CommandText and Parameters together only when the command executes, so
            ' setting the text after binding gives the same statement.
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.ExecuteNonQuery()


            ' One commit covers the admission reset, the bed updates, the death-register and
            ' housekeeping deletes and the APPLOG insert.
            _oleDbTrans.Commit()
            _sqlCon.Close()

            Return True
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            ' Unlike most methods here, this Catch block does not log. The wrapped exception
            ' carries the database error to the caller.
            Throw New Exception("Failed to Save Patient Discharge entry", ex)
        Finally
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Get  IP paramater"
    ''' <summary>
    ''' Reads the IPPARAM settings row for the session's hospital code: the housekeeping,
    ''' discharge-bill and death-detail flags, and IPN_DAYS defaulting to '0'.
    ''' </summary>
    Public Function GetIpParamDetails() As DataTable
        Try
            Dim _appSetting As New AppSettings
            Dim _oleDbCommand As New OleDbCommand
            Dim _sqlCon As New OleDbConnection
            Dim _dt As New DataTable
            Dim ssql As String = ""
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ssql = " SELECT IPC_HOUSEKEEPING,ipc_disbill,IPC_DEATHDETLS_DISCENTRY,nvl(IPN_DAYS,'0')IPN_DAYS " & _
                    " FROM IPPARAM where MH_CODE=?"
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.CommandText = ssql
            ' The session value is bound as is; If substitutes an empty string only when HoCode is
            ' missing.
            _oleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function
#End Region

#Region "Get Rmall Details "
    ''' <summary>
    ''' Returns the bed allocation rows of an IP number that have no release type or no RMC_RLNO,
    ''' with dates as 12-hour text. It opens and disposes its own connection, so its read runs
    ''' outside any transaction held elsewhere.
    ''' </summary>
    Public Function GetRmallDetails(ByVal ipno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ssql = "   SELECT RMALL.RM_SLNO,    "
            ssql &= "         RMALL.IP_NO,    "
            ssql &= "         RMALL.BD_CODE,    "
            ssql &= "         to_char(RMALL.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM') RMD_OCCUPDATE,    "
            ssql &= "         RMALL.RMC_OCCUPTYPE,    "
            ssql &= "         to_char(RMALL.RMD_RELESEDATE,'dd/mm/yyyy hh:mi:ss AM') RMD_RELESEDATE,    "
            ssql &= "         RMALL.RMC_RELESETYPE,    "
            ssql &= "         RMALL.RMC_OCCUPBY,    "
            ssql &= "         RMALL.RMC_RLNO,    "
            ssql &= "         RMALL.US_CODE,    "
            ssql &= "            RMALL.RMN_NO , "
            ssql &= "            NVL(RMALL.bdc_hour,'N') bdc_hour, "
            ssql &= "            NVL(RMALL.BDC_MINHOUR ,0) BDC_MINHOUR ,BDC_TELEACTIVATED,pk_code,RMC_MHCODE,RMC_REMARKS "
            ssql &= "    FROM RMALL   "
            ssql &= "   WHERE RMALL.IP_NO = ? AND  "
            ssql &= "            (RMALL.RMC_RELESETYPE IS NULL or (RMALL.RMC_RLNO = '' or RMALL.RMC_RLNO IS NULL) )  "
            ssql &= "            and (rmall.rm_slno <> '' OR rmall.rm_slno IS NOT NULL) "

            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader

                _dt.Load(reader)

            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' DeleteDischargeEntry treats this Nothing as a failure: its Rows access throws and
            ' the deletion rolls back.
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Check Is Billed "
    ''' <summary>
    ''' Returns a one-column table with the admission's DMC_SLNO. The table is empty when no
    ''' admission has that IP number, and Nothing is returned on error.
    ''' </summary>
    Public Function CheckIsBilled(ByVal ipno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ssql = " SELECT IPADMISS.DMC_SLNO   "
            ssql = ssql & "FROM IPADMISS  WHERE IPADMISS.IP_NO= ?  "
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader

                _dt.Load(reader)

            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Check Is Billed By User"
    ''' <summary>
    ''' Returns the code and name of the user who processed the discharge bill.
    ''' </summary>
    Public Function CheckIsBilledByUser(ByVal ipno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ssql = " select  IPC_DISBILLPROCESS_USCODE,users.USC_NAME    "
            ' SALUTATION is an inner join, so an admission whose SA_CODE has no salutation row
            ' returns nothing. The users outer join leaves USC_NAME null when no user matches.
            ssql = ssql & " from ipadmiss,users, SALUTATION where ip_no = ? AND SALUTATION.SA_CODE = IPADMISS.SA_CODE and ipadmiss.IPC_DISBILLPROCESS_USCODE=USERS.US_CODE(+)"
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader

                _dt.Load(reader)

            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Get Dr Slno for Deletion "
    ''' <summary>
    ''' Returns the death register serial for an IP number: "0" when the column is null or no row
    ''' exists, and Nothing on error.
    ''' </summary>
    Public Function GetDrSlNoForDeletion(ByVal ipno As String) As String
        Dim _appSetting As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Dim DrSLno As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ' The query runs through the class field _oleDbCommand, so this call replaces that
            ' command's text and parameters.
            _oleDbCommand.Connection = _sqlCon
            ssql = " select nvl(dr_slno,'0') dr_slno from deathregmast where ip_no = ? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            ' With no row, ExecuteScalar gives Nothing and CStr keeps it Nothing. VB's <> treats
            ' Nothing as equal to an empty string, so "0" is returned.
            DrSLno = CStr(_oleDbCommand.ExecuteScalar)
            If DrSLno <> "" Then
                Return DrSLno
            Else
                Return "0"
            End If
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Check DischargeStart From OP "
    ''' <summary>
    ''' Returns, as text, how many transblcklog entries for module 'OP' and screen 'DETH' carry this
    ''' death serial, for example "0" or "2". It runs through the class field _oleDbCommand.
    ''' </summary>
    Public Function CheckDischargeStartFromOP(ByVal drslno As String) As String
        Dim _appSetting As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Dim DrCount As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' count always returns one non-null row, so the nvl never changes the value.
            ssql = " select nvl(count(trc_module),'0') from transblcklog  "
            ssql = ssql & "where trc_module='OP' and trc_screen='DETH'and trc_pkslno=?  "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(drslno, ""))
            DrCount = CStr(_oleDbCommand.ExecuteScalar)
            If DrCount <> "" Then
                Return DrCount
            Else
                Return "0"
            End If
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "GetCleaningStatus "
    ''' <summary>
    ''' Returns every housekeeping cleaning request of an IP number, with its number and status, on
    ''' its own connection. DeleteDischargeEntry reads only the first row.
    ''' </summary>
    Public Function GetCleaningStatus(ByVal ipno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ' No ORDER BY is applied, so when an IP number has several requests, which one comes
            ' first is up to the database.
            ssql = "SELECT REQ_NO,REQ_STATUS  FROM HK_CLEANING WHERE IP_NO= ? "
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader

                _dt.Load(reader)

            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Get Dmc Slno for IPPATIENT "
    ''' <summary>
    ''' Returns the admission's DMC_SLNO for a patient and IP number pair, using the class field
    ''' _oleDbCommand.
    ''' </summary>
    Public Function GetDmcSlnoForIPPATIENT(ByVal ptno As String, ByVal ipno As String) As String
        Dim _appSetting As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Dim DmSLno As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " SELECT  nvl(DMC_SLNO,'0')DMC_SLNO FROM IPADMISS WHERE PT_NO=? AND IP_NO =? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            ' A null DMC_SLNO becomes '0' in SQL. No matching admission leaves Nothing, which
            ' compares equal to "" and also yields "0". Nothing is returned on error.
            DmSLno = CStr(_oleDbCommand.ExecuteScalar)
            If DmSLno <> "" Then
                Return DmSLno
            Else
                Return "0"
            End If
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Get Transblcklog Count Details "
    ''' <summary>
    ''' Runs the same count as CheckDischargeStartFromOP, without the nvl, through the class field
    ''' _oleDbCommand.
    ''' </summary>
    Public Function GetTransblcklogCountDetails(ByVal drslno As String) As String
        Dim _appSetting As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Dim transblcklogcount As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select count(trc_module)  from transblcklog  where trc_module='OP' and trc_screen='DETH' and trc_pkslno=? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(drslno, ""))
            transblcklogcount = CStr(_oleDbCommand.ExecuteScalar)
            If transblcklogcount <> "" Then
                Return transblcklogcount
            Else
                Return "0"
            End If
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Get Death Date Details"

    ''' <summary>
    ''' Returns the DRD_DEATH time recorded in DEATHREGMAST for an IP number as 12-hour text, or an
    ''' empty string when there is no row or the date is null.
    ''' </summary>
    Public Function GetDeathDateDetails(ByVal ipno As String) As String
        Dim _appSetting As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Dim deathdate As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' If several death rows share the IP number, ExecuteScalar returns the value from the
            ' first row.
            ssql = "  select to_char(drd_death,'dd/mm/yyyy hh:mi:ss AM') from DEATHREGMAST where ip_no=? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            deathdate = CStr(_oleDbCommand.ExecuteScalar)
            If deathdate <> "" Then
                Return deathdate
            End If
            Return ""
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region


#Region "Get death date details"

    ''' <summary>
    ''' Returns DRD_DATE from the death register as dd/mm/yyyy text, looking up by patient number
    ''' instead of IP number.
    ''' </summary>
    Public Function GetDeathDate(ByVal ptno As String) As String
        Dim _appSetting As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _dt As New DataTable
        Dim ssql As String = ""
        Dim deathdate As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = ssql + "SELECT to_char(DRD_DATE,'dd/mm/yyyy') FROM DEATHREGMAST WHERE pt_no=?"
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            ' The bound value is ptno with one space appended; a null ptno binds a single space.
            _oleDbCommand.Parameters.AddWithValue("?", If(ptno, "") & " ")
            deathdate = CStr(_oleDbCommand.ExecuteScalar)
            If deathdate <> "" Then
                Return deathdate
            End If
            Return ""
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region
#Region "Get Rmall Details for Discharge Entry save"
    ''' <summary>
    ''' Reads the same bed-allocation columns as GetRmallDetails, but also keeps rows released with
    ''' type 'D' and formats dates without the time. A caller inside a transaction passes its
    ''' connection and transaction, so the read sees that transaction's uncommitted changes.
    ''' </summary>
    Public Function GetRmallDetailsForDischargeEntrySave(ByVal ipno As String, Optional ByVal _sqlCon As OleDbConnection = Nothing, Optional ByVal _oleDbTrans As OleDbTransaction = Nothing) As DataTable
        Dim _appSetting As New AppSettings
        Dim tmp_oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""
        ' True only when this method opened the connection itself; it decides whether the
        ' connection is closed and disposed here.
        Dim blnCloseConnection As Boolean = False
        Try
            ' With no connection passed in, a new one is opened from the connection string and
            ' later closed and disposed by this method.
            If IsNothing(_sqlCon) Then
                _sqlCon = New OleDbConnection
                _sqlCon.ConnectionString = _appSetting.GetConnectionString
                _sqlCon.Open()
                blnCloseConnection = True
            End If
            tmp_oleDbCommand.Connection = _sqlCon
            ' The caller's transaction is set on the command, because OleDb requires it for
            ' commands on a connection with a pending local transaction.
            If Not IsNothing(_oleDbTrans) Then
                tmp_oleDbCommand.Transaction = _oleDbTrans
            End If
            ssql = "   SELECT RMALL.RM_SLNO,    "
            ssql &= "         RMALL.IP_NO,    "
            ssql &= "         RMALL.BD_CODE,    "
            ssql &= "         to_char(RMALL.RMD_OCCUPDATE,'dd/mm/yyyy') RMD_OCCUPDATE,    "
            ssql &= "         RMALL.RMC_OCCUPTYPE,    "
            ssql &= "         to_char(RMALL.RMD_RELESEDATE,'dd/mm/yyyy') RMD_RELESEDATE,    "
            ssql &= "         RMALL.RMC_RELESETYPE,    "
            ssql &= "         RMALL.RMC_OCCUPBY,    "
            ssql &= "         RMALL.RMC_RLNO,    "
            ssql &= "         RMALL.US_CODE,    "
            ssql &= "            RMALL.RMN_NO , "
            ssql &= "            NVL(RMALL.bdc_hour,'N') bdc_hour, "
            ssql &= "            NVL(RMALL.BDC_MINHOUR ,0) BDC_MINHOUR ,BDC_TELEACTIVATED,pk_code,RMC_MHCODE,RMC_REMARKS "
            ssql &= "    FROM RMALL   "
            ssql &= "   WHERE RMALL.IP_NO = ? AND  "
            ' Adds RMC_RELESETYPE 'D' to the conditions used by GetRmallDetails, so rows already
            ' released by a discharge are returned too.
            ssql &= "            (RMALL.RMC_RELESETYPE IS NULL or RMALL.RMC_RELESETYPE = 'D' or (RMALL.RMC_RLNO = '' or RMALL.RMC_RLNO IS NULL) )  "
            ssql &= "            and (rmall.rm_slno <> '' OR rmall.rm_slno IS NOT NULL) "

            tmp_oleDbCommand.CommandText = ssql
            tmp_oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = tmp_oleDbCommand.ExecuteReader

                _dt.Load(reader)

            End Using
            ' A caller's connection is left open, so the caller can keep using it and its
            ' transaction.
            If blnCloseConnection Then
                _sqlCon.Close()
            End If
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' When the connection came from the caller, neither it nor the command is disposed
            ' here.
            If blnCloseConnection Then
                tmp_oleDbCommand.Dispose()
                _sqlCon.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "Check Death Of Patient If Yes change statust from discharge will not happen"

    ''' <summary>
    ''' Returns the number of death register rows for a patient as text, for example "0" or "1", and
    ''' Nothing on error.
    ''' </summary>
    Public Function CheckDeathOfPatient(ByVal Pt_No As String) As String
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim ssql As String = ""
        Dim deathstate As String = "0"
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' count(*) always returns exactly one row, so ExecuteScalar never yields Nothing here,
            ' and CType converts the number to its decimal text.
            ssql = "Select count ( *)  from  DEATHREGMAST where pt_no =?"
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.AddWithValue("?", If(Pt_No, ""))
            deathstate = CType(_oleDbCommand.ExecuteScalar, String)

            Return deathstate
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Get FandB Requisition Pending DETAILS"

    ''' <summary>
    ''' Returns the rows of the view VW_PAT_PENDINGBILLS for one IP number, with patient number,
    ''' name, bed and KOT details.
    ''' </summary>
    Public Function GetPendingFandBRequisitionDetails(ByVal Ip_no As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' The hh12:mi AM mask gives the hour and minute with AM or PM and no seconds.
            ssql = " select  PATIENTNO, IPNO, NAME, BED, KOTNO, to_char(KOTDATE,'dd/mm/yyyy hh12:mi AM') KOTDATE from VW_PAT_PENDINGBILLS "

            ssql += "where " & " " & " IPNO=?"

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(Ip_no, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)

            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Pharmacy Refund REQUISITION DETAILS"

    ''' <summary>
    ''' Lists pending pharmacy return requests: not cancelled and with no Mrc_Slno yet.
    ''' </summary>
    Public Function GetPendingPharmacyRefundRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' The aliases reuse the pharmacy requisition column names (Dr_Slno, Drd_Date,
            ' Bmc_Slno1, Bmc_Slno, Drc_Cancel), giving the same result columns as those lists. The
            ' inner join to Mretreqdetl keeps only requests with a detail line and yields one row
            ' per line.
            ssql = "Select Mretreqmast.Mrq_Slno Dr_Slno,To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,Nvl(Mretreqmast.Mrc_Slno,'0') Bmc_Slno1, (Nvl(Mretreqmast.Mrq_Slno,'0')  || '  -  ' || Substr((To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss')),0,16)) Bmc_Slno, Nvl(Mretreqmast.Mrc_Cancel,'N') Drc_Cancel,Mretreqmast.Ph_Code,Mretreqmast.Ou_Code From Mretreqmast,Mretreqdetl Where Mretreqmast.Mrq_Slno = Mretreqdetl.Mrq_Slno And Mretreqmast.Mrc_Slno Is Null And Nvl(Mretreqmast.Mrc_Cancel,'N') = 'N' And Mretreqmast.Ip_No = ? Order By Mretreqmast.Mrq_Slno Asc"

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Completed Pharmacy Refund REQUISITION DETAILS"

    ''' <summary>
    ''' Lists closed return requests (Mrc_Close 'Y') that are not cancelled. Distinct collapses the
    ''' one-row-per-detail-line join into one row per request, because every selected column comes
    ''' from the master table.
    ''' </summary>
    Public Function GetCompletedPharmacyRefundRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = "Select Distinct Mretreqmast.Mrq_Slno Dr_Slno,To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,Nvl(Mretreqmast.Mrc_Slno,'0') Bmc_Slno1, (Nvl(Mretreqmast.Mrq_Slno,'0')  || '  -  ' || Substr((To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss')),0,16)) Bmc_Slno, Nvl(Mretreqmast.Mrc_Cancel,'N') Drc_Cancel,Mretreqmast.Ph_Code,Mretreqmast.Ou_Code From Mretreqmast,Mretreqdetl Where Mretreqmast.Mrq_Slno = Mretreqdetl.Mrq_Slno And Mretreqmast.Mrc_Close = 'Y' And Nvl(Mretreqmast.Mrc_Cancel,'N') = 'N' And Mretreqmast.Ip_No = ? Order By Mretreqmast.Mrq_Slno Asc"
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Cancelled Pharmacy Refund REQUISITION DETAILS"

    ''' <summary>
    ''' Lists return requests with Mrc_Cancel 'Y', the value the 'Mr' branch of
    ''' CancelDischargeRequest writes. This query reads only the master table, so requests without
    ''' detail lines are included too.
    ''' </summary>
    Public Function GetCancelledPharmacyRefundRequisitionDetails(ByVal IpNo As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = "Select Mretreqmast.Mrq_Slno Dr_Slno,To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,Nvl(Mretreqmast.Mrc_Slno,'0') Bmc_Slno1, (Nvl(Mretreqmast.Mrq_Slno,'0')  || '  -  ' || Substr((To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss')),0,16)) Bmc_Slno, Nvl(Mretreqmast.Mrc_Cancel,'N') Drc_Cancel,Mretreqmast.Ph_Code,Mretreqmast.Ou_Code From Mretreqmast Where Nvl(Mretreqmast.Mrc_Cancel,'N') = 'Y' And Mretreqmast.Ip_No = ? Order By Mretreqmast.Mrq_Slno Asc"

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region

#Region "Get Pending Pharmacy Refund Request DETAILS"
    ''' <summary>
    ''' Distinct pending return requests with the same filter as
    ''' GetPendingPharmacyRefundRequisitionDetails but no ordering. Bmc_Slno here is Mrc_Slno
    ''' defaulted to '0', and the Is Null filter makes it '0' in every row.
    ''' </summary>
    Public Function GetPendingPharmacyRefundRequestDetails(ByVal ipno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = "Select Distinct Mretreqmast.Mrq_Slno Dr_Slno,To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss AM') As Drd_Date,Nvl(Mretreqmast.Mrc_Slno,'0') Bmc_Slno, Nvl(Mretreqmast.Mrc_Cancel,'N') Drc_Cancel,Mretreqmast.Ph_Code,Mretreqmast.Ou_Code From Mretreqmast,Mretreqdetl Where Mretreqmast.Mrq_Slno = Mretreqdetl.Mrq_Slno And Nvl(Mretreqmast.Mrc_Cancel,'N') = 'N' And Mretreqmast.Mrc_Slno Is Null And Mretreqmast.Ip_No = ? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function
#End Region

#Region "Get Pharmacy Refund Requisition Pending DETAILS"

    ''' <summary>
    ''' Returns each item line of one return request under the pharmacy requisition column names,
    ''' with item name, quantity, pharmacy, user and outlet.
    ''' </summary>
    Public Function GetPharmacyRefundRequisitionPendingDetails(ByVal drslno As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' Bmc_Slno is the return number from Mretdetl matched on the request's Mrc_Slno and
            ' item, falling back to 'Not Billed'. The pharmacy name is looked up where
            ' Pharmacy.OU_Code equals the request's Ph_Code.
            ssql = "Select Distinct To_Char(Mretreqmast.Mrd_Date,'dd/mm/yyyy hh:mi:ss AM') Drd_Date, Nvl((Select Distinct Mretdetl.Mr_No From Mretdetl Where Mrc_Slno = Mretreqmast.Mrc_Slno And It_Code = Mretreqdetl.It_Code),'Not Billed') Bmc_Slno, (Select Meddesc.Itc_Desc From Meddesc Where It_Code = Mretreqdetl.It_Code) Medname, Mretreqdetl.It_Code,Mretreqdetl.Mrn_Qty Drn_Qty, (Select Phc_Name From Pharmacy Where OU_Code = Mretreqmast.Ph_Code) Phname,Mretreqmast.Mrc_Cancel Drc_Cancel, Usc_Name,Ouc_Desc,Mretreqmast.Mrq_Slno From Mretreqmast,Mretreqdetl,Users,Outlet Where Mretreqmast.Mrq_Slno = Mretreqdetl.Mrq_Slno And Mretreqmast.Us_Code = Users.Us_Code(+) And Mretreqmast.Ou_Code = Outlet.Ou_Code(+) And Mretreqmast.Mrq_Slno = ? Order By Mretreqmast.Mrq_Slno Asc"

            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", If(drslno, ""))

            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            ssql = ""
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _sqlCon.Dispose()
        Finally
            _sqlCon.Dispose()
            _oleDbCommand.Dispose()
        End Try
    End Function

#End Region
End Class
