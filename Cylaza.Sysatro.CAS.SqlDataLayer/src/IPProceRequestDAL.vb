' Reads patient procedure requests from Oracle-style tables (NVL, DECODE, (+) outer joins, dual)
' through OleDb. It returns a patient's request headers, the detail lines of one request with
' prices and pickup details, the latest request number, the active common procedures, and the open
' requests for one procedure. Each method opens its own connection from AppSettings, builds SQL
' with positional ? markers, binds values in marker order and loads the reader into a DataTable.
' The methods share no state. On error each method logs the method name and request URL and
' returns Nothing, so callers must check for Nothing before using the result.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core


Public Class IPProceRequestDAL

    ''' <summary>
    ''' The argument is compared with PATPROCDREQDET.PR_SLNO, so the method returns the detail lines
    ''' of one request and not every request of a patient. Each line carries its procedure name,
    ''' rate, amount, pickup time and container, and the request's dates.
    ''' </summary>
    Public Function GetAllDataByPatientNo(ByVal _PtNo As String) As DataTable
        Dim dt As New DataTable
        Dim AppSettingsclass As New AppSettings
        Dim comm As OleDbCommand = New OleDbCommand
        Dim econ As OleDbConnection = New OleDbConnection
        Try
            Dim _Query As String = ""
            econ.ConnectionString = AppSettingsclass.GetConnectionString()
            econ.Open()
            comm.Connection = econ
            ' Slno and ItemSlno use the same numbering by USD_PICKUPDATE ascending, so the two
            ' columns always hold equal values on a row.
            _Query = "  SELECT  ROW_NUMBER() OVER (ORDER BY USD_PICKUPDATE ASC) AS Slno,ROW_NUMBER() OVER (ORDER BY USD_PICKUPDATE ASC) AS ItemSlno, PR_SLNO,    "
            _Query += "         PD_CODE AS ProcedureCode,    "
            _Query += "         (SELECT concat(concat(PDC_DESC,' ('),concat(PDC_ALIAS,')')) FROM PRODESCRIPTION WHERE patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE)AS ProcedureName,    "
            _Query += "             PRN_QTY AS Qty,Nvl(Prn_Billqty,0) Billqty,Nvl(Prn_Cancelqty,0) Cancelqty,PP_CODE AS PickTimeCode, "
            _Query += " (SELECT NVL(pdn_rate,'0') FROM PRODESCRIPTION  WHERE patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE) AS UnitAmount,  "
            ' Amount is quantity times rate. For example, a quantity of 2 at a rate of 150 gives
            ' 300. If the procedure has no PRODESCRIPTION row, the subquery yields null, the
            ' product is null and the outer NVL turns it into 0.
            _Query += " NVL ( (PRN_QTY * (SELECT NVL(pdn_rate,'0') FROM PRODESCRIPTION  WHERE patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE)), 0.00) AS Amount,"
            _Query += "            (SELECT PPC_DESC FROM PICKUPTIME WHERE patprocdreqdet.PP_CODE = PICKUPTIME.PP_CODE) AS PickTime, "
            ' When the container colour is null (turned into 'N') or is literally 'N',
            ' PickContainerCode is the bare PPC_CODE. Otherwise it is the code, a comma and the
            ' colour, so a code of 5 with colour RED gives "5,RED".
            _Query += "                  Decode(Nvl(Pickupcontainers.Ppc_Color,'N'),'N',PICKUPCONTAINERS.PPC_CODE,"
            _Query += "                  PICKUPCONTAINERS.PPC_CODE || ',' || Pickupcontainers.Ppc_Color) PickContainerCode, "
            _Query += "            Pickupcontainers.Ppc_Color PickContainerColor, "
            _Query += "            (SELECT PPC_CONTAINER FROM PICKUPCONTAINERS WHERE patprocdreqdet.PPC_CODE = PICKUPCONTAINERS.PPC_CODE) AS PickContainer, "
            _Query += "            (SELECT PCC_TYPE FROM PROCATEGORY,PRODESCRIPTION WHERE PROCATEGORY.PC_CODE(+)= PRODESCRIPTION.PC_CODE AND patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE ) AS Proced, "
            ' PickBy defaults to 'Z' and Priority to 'L' when empty. Saved=1, Removed=0 and
            ' Edited=0 are constant flags on every row. NVL2 reduces BMC_SLNO to 'Y' or 'N'
            ' depending on whether it is set.
            _Query += "             nvl(USC_PICKUPUSERCODE,'Z') AS PickBy,TO_CHAR(USD_PICKUPDATE,'DD/MM/YYYY HH12:MI AM') AS PickDate,NVL(TRIM(PROCEDURE_PRIORITY),'L') AS Priority,1 as Saved,0 as Removed,0 as Edited,nvl2(PATPROCDREQDET.BMC_SLNO,'Y','N') BMC_SLNO,PAC_MARK"
            _Query += "         ,(SELECT NVL(PDC_REPTYPE,'N') FROM PRODESCRIPTION  WHERE patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE) AS REPORTTYPE,PATPROCDREQDET.REMARKS,   "
            _Query += " (Select To_Char(Prd_Date,'dd/MM/yyyy') From Patprocdreqmst Where Patprocdreqmst.Pr_slno = Patprocdreqdet.Pr_Slno) SelectDate, "
            ' ReqDate falls back to PRD_DATE when there is no ordered date, so SelectDate and
            ' ReqDate are equal for requests that were never given an ordered date.
            _Query += " (Select To_Char(Nvl(Prd_Ordered_Date,Prd_Date),'dd/MM/yyyy') From Patprocdreqmst Where Patprocdreqmst.Pr_slno = Patprocdreqdet.Pr_Slno) ReqDate "
            _Query += "    FROM  PATPROCDREQDET,Pickupcontainers     "
            ' The (+) outer join keeps detail lines whose container code has no PICKUPCONTAINERS
            ' row. For those lines the colour and code columns come back null.
            _Query += "             WHERE PR_SLNO = ? And Pickupcontainers.Ppc_Code(+) =  PATPROCDREQDET.Ppc_Code "
            comm.CommandText = _Query
            comm.Parameters.AddWithValue("?", If(_PtNo, String.Empty))
            Using odr As OleDbDataReader = comm.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            comm.Dispose()
            econ.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row with rec_exists. When a request exists for this admission and patient,
    ''' it holds the highest PR_SLNO of the patient's requests for this admission. Otherwise it
    ''' holds 'N'.
    ''' </summary>
    Public Function GetProcedNumberStauts(ByVal _Pt_No As String, ByVal _IpNo As String) As DataTable
        Dim dt As New DataTable
        Dim AppSettingsclass As New AppSettings
        Dim comm As OleDbCommand = New OleDbCommand
        Dim econ As OleDbConnection = New OleDbConnection
        Try
            Dim _Query As String = ""
            econ.ConnectionString = AppSettingsclass.GetConnectionString()
            econ.Open()
            comm.Connection = econ
            _Query = "  SELECT CASE  "
            _Query += "         WHEN EXISTS (SELECT    "
            _Query += "         PR_SLNO "
            _Query += "             FROM PATPROCDREQMST "
            _Query += "            WHERE IP_NO = ? "
            ' EXISTS checks only the master table, while MAX joins to the details. A header with
            ' no detail lines therefore passes the check but gives a null rec_exists rather than
            ' 'N'.
            _Query += "            AND PT_NO=?) THEN (SELECT MAX("
            _Query += "             P1.PR_SLNO)"
            _Query += "              FROM PATPROCDREQDET P1,"
            _Query += "    PATPROCDREQMST P2    "
            _Query += "             WHERE P1.PR_SLNO = P2.PR_SLNO "
            _Query += "            AND P2.PT_NO = ? AND P2.IP_NO = ?)"
            _Query += "              ELSE 'N' "
            _Query += "             END AS rec_exists FROM dual"
            comm.CommandText = _Query
            ' Parameter order follows the markers: the IP number and patient number for the
            ' first subquery, then the patient number and IP number for the second.
            comm.Parameters.AddWithValue("?", If(_IpNo, String.Empty))
            comm.Parameters.AddWithValue("?", If(_Pt_No, String.Empty))
            comm.Parameters.AddWithValue("?", If(_Pt_No, String.Empty))
            comm.Parameters.AddWithValue("?", If(_IpNo, String.Empty))
            Using odr As OleDbDataReader = comm.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            comm.Dispose()
            econ.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the patient's request headers, newest first by PRD_DATE, with Slno numbered by
    ''' PR_SLNO descending. The second argument's meaning depends on EntryFrom. For "CA" it is
    ''' compared with VISIT_SLNO. For any other value it is compared with Ip_no.
    ''' </summary>
    Public Function GetMasterDataByPatientNoandId(ByVal _PtNo As String, ByVal _IpNo As String, Optional ByVal EntryFrom As String = "") As DataTable
        Dim dt As New DataTable
        Dim AppSettingsclass As New AppSettings
        Dim comm As OleDbCommand = New OleDbCommand
        Dim econ As OleDbConnection = New OleDbConnection
        Try
            Dim _Query As String = ""
            econ.ConnectionString = AppSettingsclass.GetConnectionString()
            econ.Open()
            comm.Connection = econ
            _Query = "  SELECT ROW_NUMBER() OVER(ORDER BY PR_SLNO DESC) AS Slno, "
            _Query += "         PR_SLNO AS ReqNo, PATPROCDREQMST.DO_CODE AS DoctorCode,nvl(PRC_CANCEL,'N') PRC_CANCEL,  "
            _Query += "        (SELECT "
            _Query += "             DOC_NAME "
            _Query += "            FROM DOCTOR "
            _Query += "            WHERE DOCTOR.DO_CODE = PATPROCDREQMST.DO_CODE) AS DoctorName ,LB_CODE AS OutletCode,"
            _Query += "            (SELECT "
            _Query += "              BCC_DESC"
            _Query += "    FROM BILLCOUNTER   "
            _Query += "             WHERE BILLCOUNTER.OU_CODE = PATPROCDREQMST.LB_CODE) AS OutletName,PRD_DATE AS ProcedureDate, "
            _Query += "  NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName"
            _Query += "           FROM PATPROCDREQMST,USERS "
            _Query += "             WHERE Pt_No = ? "
            ' The outer join to USERS keeps headers that have no matching user. UserName prefers
            ' USC_REALNAME and falls back to USC_NAME.
            _Query += " AND" & vbTab & "PATPROCDREQMST.US_CODE=USERS.US_CODE(+)"
            ' The patient number is bound before the SQL is complete. This is correct because
            ' OleDb matches values to ? markers by position, and Pt_No is the first marker.
            comm.Parameters.AddWithValue("?", If(_PtNo, String.Empty))
            If EntryFrom <> "CA" Then
                ' Besides requests on this admission, headers that have an ordered date and module
                ' 'NS' are included whatever their Ip_no.
                _Query += "             AND (Ip_no = ? Or (Prd_Ordered_Date Is Not Null And Prc_Module = 'NS')) ORDER BY PRD_DATE DESC"
            Else
                _Query += "             AND VISIT_SLNO = ?  ORDER BY PRD_DATE DESC"
            End If
            ' Both branches append exactly one marker, so one binding after the If serves either
            ' case.
            comm.Parameters.AddWithValue("?", If(_IpNo, String.Empty))

            comm.CommandText = _Query
            Using odr As OleDbDataReader = comm.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            comm.Dispose()
            econ.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists only common procedures with status 'Y', sorted by description. The query takes no
    ''' parameters.
    ''' </summary>
    Public Function GetCommonProcPackage() As DataTable
        Dim dt As New DataTable
        Dim AppSettingsclass As New AppSettings
        Dim comm As OleDbCommand = New OleDbCommand
        Dim econ As OleDbConnection = New OleDbConnection
        Try
            Dim _Query As String = ""
            econ.ConnectionString = AppSettingsclass.GetConnectionString()
            econ.Open()
            comm.Connection = econ
            _Query = "  SELECT   COMMONPROCEDUREMAST.CO_CODE  ,  "
            _Query += "         COMMONPROCEDUREMAST.COC_DESC,   "
            _Query += "          COMMONPROCEDUREMAST.COC_ALIAS   "
            _Query += "              FROM COMMONPROCEDUREMAST  "
            _Query += "             WHERE COMMONPROCEDUREMAST.COC_STATUS = 'Y' "
            _Query += "            ORDER BY COMMONPROCEDUREMAST.COC_DESC ASC "
            comm.CommandText = _Query
            Using odr As OleDbDataReader = comm.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            comm.Dispose()
            econ.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Despite the name, this returns rows and not a count. Each row is a detail line for this
    ''' admission and procedure code whose header is not cancelled and whose PAC_MARK is not set.
    ''' Null counts as 'N' in both tests. The newest request comes first, so a caller can count the
    ''' rows or read the latest match.
    ''' </summary>
    Public Function GetPendingProcedureCounts(ByVal ProcCode As String, ByVal ipno As String) As DataTable
        Dim AppSettingsclass As New AppSettings
        Dim Dti As New DataTable
        Dim strCount As String
        Dim comm As OleDbCommand = New OleDbCommand
        Dim econ As OleDbConnection = New OleDbConnection
        strCount = ""
        Try
            econ.ConnectionString = AppSettingsclass.GetConnectionString()
            econ.Open()
            comm.Connection = econ
            strCount = " Select PRODESCRIPTION.PDC_DESC, PATPROCDREQDET.PD_CODE "
            strCount += " from PATPROCDREQMST, PATPROCDREQDET, PRODESCRIPTION "
            strCount += " where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
            strCount += " and PATPROCDREQDET.PD_CODE = PRODESCRIPTION.PD_CODE AND NVL(PATPROCDREQMST.PRC_CANCEL, 'N') = 'N'  AND NVL(PATPROCDREQDET.PAC_MARK, 'N') = 'N' "
            strCount += " AND PATPROCDREQMST.ip_no=? "
            strCount += " AND PATPROCDREQDET.PD_code=? order by PATPROCDREQMST.PR_SLNO desc "
            comm.CommandText = strCount
            ' The signature takes the procedure code first, but the admission number is bound
            ' first because its ? marker comes first in the SQL.
            comm.Parameters.AddWithValue("?", If(ipno, String.Empty))
            comm.Parameters.AddWithValue("?", If(ProcCode, String.Empty))
            Using odr As OleDbDataReader = comm.ExecuteReader
                Dti.Load(odr)
            End Using
            Return Dti
        Catch ex As Exception
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            comm.Dispose()
            econ.Dispose()
        End Try
    End Function

End Class
