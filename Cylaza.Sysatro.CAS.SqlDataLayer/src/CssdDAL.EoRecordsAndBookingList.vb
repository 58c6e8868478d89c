' Data-access members of CssdDAL for equipment-output HTML records, completed sterilisation
' bookings, billed procedures tied to a machine, issued kits, production items and a queued
' booking SMS. Each method opens its own OleDb connection from AppSettings.GetConnectionString,
' builds its SQL text, and then either loads the result into a DataTable or runs a write. No
' connection or command state is shared between calls. Errors are logged through
' AppSettings.SaveTextToFile with the method name and request URL and then swallowed: the two
' writers report False and the readers return Nothing. Where '?' placeholders are used, OleDb
' binds them by position, so every method adds its parameters in the exact order the placeholders
' appear in the text.
Imports System.Web
Imports System.Web.UI.Page
Imports System.IO
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class CssdDAL

    ''' <summary>
    ''' Inserts one output record inside a transaction. The next CEN_CODE is read as the current
    ''' maximum plus one on the same connection and transaction, and then the row is written and
    ''' committed. An empty table gives NVL(...,0) = 0, so the first record gets CEN_CODE 1. On any
    ''' failure the error is logged, the transaction is rolled back and False is returned.
    ''' </summary>
    Public Function InsertEoRecord(ByVal CssdEoDto As CssdEORecordDto) As Boolean
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim appSettings As New AppSettings
        Dim scon As New SettingsDAL
        con.ConnectionString = appSettings.GetConnectionString()
        con.Open()
        cmd.Connection = con
        Dim txn As OleDbTransaction
        txn = con.BeginTransaction
        cmd.Transaction = txn
        Try
            Dim sql As String
            Dim iNextID As Integer
            sql = "select nvl(max(CEN_CODE),0) NxtID from CSSDEOHTMLOUTPUT"
            cmd.CommandText = sql
            ' ExecuteScalar returns the NVL'd maximum, which is converted implicitly to Integer.
            ' Reading it under txn ties the value to the insert that follows in the same
            ' transaction.
            iNextID = cmd.ExecuteScalar

            Dim MySearchQuery As String
            ' The report date is inlined as text rather than bound. The .NET pattern with
            ' InvariantCulture produces 12-hour time plus an AM/PM designator, and the database
            ' mask 'dd/MM/yyyy HH:MI:SS AM' parses that back; for example, 14:30:15 is written as
            ' '02:30:15 PM'. The four '?' placeholders then take MH_CODE, US_CODE, CEC_CANCEL and
            ' the HTML, in that order.
            MySearchQuery = "insert into CSSDEOHTMLOUTPUT(CEN_CODE,MH_CODE,US_CODE,CEC_CANCEL,CEC_HTMLDATA,CED_REPORTDATE) values(" & iNextID + 1 & ", ? , ? , ? , ? , to_date('" & CssdEoDto.CED_REPORTDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH:MI:SS AM')) "
            ' Nothing codes are coalesced to empty strings before binding, here and for the next
            ' two fields.
            cmd.Parameters.AddWithValue("MH_CODE", If(CssdEoDto.MH_CODE, ""))
            cmd.Parameters.AddWithValue("US_CODE", If(CssdEoDto.US_CODE, ""))
            cmd.Parameters.AddWithValue("CEC_CANCEL", If(CssdEoDto.CEC_CANCEL, ""))
            ' The HTML body is bound with an explicit LongVarChar type instead of AddWithValue's
            ' inferred type, so long markup travels as long text. It is trimmed first, and a
            ' Nothing body throws here and ends in the rollback path.
            Dim oMyParameter As OleDbParameter = New OleDbParameter("htmldata", OleDbType.LongVarChar)
            oMyParameter.Value = CssdEoDto.CEC_HTMLDATA.Trim.ToString
            cmd.Parameters.Add(oMyParameter)
            cmd.CommandText = MySearchQuery
            cmd.ExecuteNonQuery()

            sql = ""
            ' Commit happens only after the insert succeeds, so the ID read and the row it was
            ' computed for land together.
            txn.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback discards the insert so that no half-written record remains; the caller only
            ' sees False.
            txn.Rollback()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists non-cancelled output records for one MH_CODE, joined to USERS for the user name,
    ''' newest first. EODATE is a display string while EODATED keeps the raw date. Ordering uses
    ''' EODATED because sorting the dd/MM text would order by day of month. If anything fails, the
    ''' function result is never assigned, so the caller receives Nothing rather than an empty
    ''' table.
    ''' </summary>
    Public Function GetEoRecord(Optional ByVal MHCode As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim appSettings As New AppSettings
        Dim oDatatable As DataTable
        Dim MySearchQuery As String = ""
        oDatatable = New DataTable
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            MySearchQuery += "SELECT CEN_CODE, "
            MySearchQuery += "  TO_CHAR(CSSDEOHTMLOUTPUT.CED_REPORTDATE,'dd/MM/yyyy HH12:MI AM') EODATE, "
            MySearchQuery += "  CSSDEOHTMLOUTPUT.CED_REPORTDATE EODATED, "
            MySearchQuery += "  CSSDEOHTMLOUTPUT.MH_CODE, "
            MySearchQuery += "  CSSDEOHTMLOUTPUT.US_CODE, "
            MySearchQuery += "  Users.Usc_Name USNAME "
            MySearchQuery += "FROM CSSDEOHTMLOUTPUT, "
            MySearchQuery += "  USERS "
            MySearchQuery += "WHERE Cssdeohtmloutput.Us_Code =Users.Us_Code "
            MySearchQuery += "AND CSSDEOHTMLOUTPUT.MH_CODE   = ? "
            ' The parameter is added as soon as its placeholder is written, which keeps the
            ' positional order. A Nothing code becomes an empty string.
            cmd.Parameters.AddWithValue("MH_CODE", If(MHCode, ""))
            MySearchQuery += "AND CSSDEOHTMLOUTPUT.CEC_CANCEL='N' "
            MySearchQuery += "ORDER BY EODATED DESC"


            cmd.CommandText = MySearchQuery
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oDatatable.Load(reader)
            End Using
            GetEoRecord = oDatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches a single non-cancelled record for printing, including its HTML body. Both MH_CODE
    ''' and CEN_CODE must match, and the two parameters are added in that placeholder order. RepID
    ''' is trimmed before binding, so padded IDs still match; a Nothing RepID throws at Trim and the
    ''' method returns Nothing.
    ''' </summary>
    Public Function GetEoRecordPrint(ByVal RepID As String, ByVal MHCode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim appSettings As New AppSettings
        Dim oDatatable As DataTable
        Dim MySearchQuery As String = ""
        oDatatable = New DataTable
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            MySearchQuery += "SELECT CEN_CODE, "
            MySearchQuery += "  TO_DATE(CED_REPORTDATE,'dd/MM/yyyy') EODATE, "
            MySearchQuery += "  MH_CODE, "
            MySearchQuery += "  US_CODE, "
            MySearchQuery += "  CEC_HTMLDATA HTMLDATA "
            MySearchQuery += "FROM CSSDEOHTMLOUTPUT "
            MySearchQuery += "WHERE MH_CODE = ? "
            cmd.Parameters.AddWithValue("MH_CODE", If(MHCode, ""))
            MySearchQuery += "AND CEC_CANCEL='N' "
            MySearchQuery += "AND CEN_CODE  = ?"
            cmd.Parameters.AddWithValue("CEN_CODE", RepID.Trim)

            cmd.CommandText = MySearchQuery
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oDatatable.Load(reader)
            End Using
            GetEoRecordPrint = oDatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists sterilisation bookings whose end time has already passed, joined to their equipment.
    ''' Cancelled bookings and those with CSC_ITEMADDED = 'C' are excluded. A missing item-added
    ''' flag counts as 'N' and is returned as STRSTATUS. Rows come highest serial number first.
    ''' </summary>
    Public Function GetBookingList(Optional ByVal filter As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim appSettings As New AppSettings
        Dim oDatatable As DataTable
        Dim MySearchQuery As String = ""
        oDatatable = New DataTable
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            MySearchQuery += "SELECT CSSDBOOKING.CSN_SLNO, "
            MySearchQuery += "  TO_CHAR(CSSDBOOKING.CSD_STARTTIME,'dd/MM/yyyy') Bookeddate, "
            ' 'hh:mi' is the 12-hour clock with no AM/PM marker, so 02:00 and 14:00 both read
            ' '02:00'. CSD_STARTTIME below carries the full value with its marker.
            MySearchQuery += "  TO_CHAR(CSSDBOOKING.CSD_STARTTIME,'hh:mi') steriltime, "
            MySearchQuery += "  EQUIPMENTS.SCH_DURATION duration, "
            MySearchQuery += " TO_CHAR(CSSDBOOKING.CSD_STARTTIME,'dd/MM/yyyy HH12:MI:SS AM')  CSD_STARTTIME, "
            MySearchQuery += " TO_CHAR(CSSDBOOKING.CSD_ENDTIME,'dd/MM/yyyy HH12:MI:SS AM')  CSD_ENDTIME,"
            MySearchQuery += "  CSSDBOOKING.EQ_CODE,INITCAP(EQUIPMENTS.EQ_NAME) EQ_NAME, "
            MySearchQuery += "  CSSDBOOKING.US_CODE, "
            MySearchQuery += "  NVL(INITCAP(CSSDBOOKING.CSC_BOOKEDBY),'') CSC_BOOKEDBY, "
            MySearchQuery += "  NVL(CSC_ITEMADDED,'N') STRSTATUS "
            MySearchQuery += "FROM CSSDBOOKING,EQUIPMENTS "
            MySearchQuery += "WHERE NVL(CSC_CANCELLED,'N')='N' "
            MySearchQuery += "AND CSSDBOOKING.EQ_CODE=EQUIPMENTS.EQ_CODE "
            MySearchQuery += "AND NVL(CSC_ITEMADDED,'N') <> 'C' "
            MySearchQuery += "AND CSSDBOOKING.CSD_ENDTIME < sysdate "
            ' The caller's filter is inserted as written after the last fixed condition. It must
            ' therefore start with AND and end with a space before ORDER BY, e.g. "AND
            ' CSSDBOOKING.EQ_CODE='X' ".
            If filter <> "" Then
                MySearchQuery += filter
            End If
            MySearchQuery += "ORDER BY CSN_SLNO DESC"


            cmd.CommandText = MySearchQuery
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oDatatable.Load(reader)
            End Using
            GetBookingList = oDatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bill lines whose procedure is mapped to the given machine with PROCMARKED = 'Y'.
    ''' Lines on cancelled bills and lines already accepted by radiology are skipped. Patient number
    ''' and bill number narrow the result only when they are non-empty. SLNO numbers the rows from 1
    ''' in descending bill-serial order. On error Nothing is returned.
    ''' </summary>
    Public Function GetConBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Selectcmd As New OleDbCommand
        Dim dttemp As New DataTable
        Dim Dto As New List(Of UserGroupDto)
        Dim slctqry As String = ""
        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            Selectcmd.Connection = con

            slctqry = " SELECT  ROW_NUMBER () OVER (ORDER BY  BILLMAST.BMC_SLNO DESC) AS SLNO, "
            slctqry = slctqry + "        BILLMAST.PT_NO, "
            slctqry = slctqry + "       BILLMAST.BMC_SLNO AS BILLNO, "
            slctqry = slctqry + "       BILLMAST.BM_NO AS BM_NO, "
            slctqry = slctqry + "       TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy') AS BILLDATE, "
            slctqry = slctqry + "       (SELECT PDC_DESC "
            slctqry = slctqry + "       FROM PRODESCRIPTION "
            slctqry = slctqry + "        WHERE BILLDETL.PD_CODE = PRODESCRIPTION.PD_CODE) "
            slctqry = slctqry + "       AS PROCNAME, "
            slctqry = slctqry + "        BILLDETL.PD_CODE AS PROCCODE,BILLDETL.BMC_CNT "
            slctqry = slctqry + "       FROM BILLMAST, BILLDETL "
            slctqry = slctqry + "  WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            ' Optional conditions are appended together with their parameters, so PT_NO, then
            ' OP_NO, then EQ_CODE always line up with the placeholders actually present.
            If Pt_no <> "" Then
                slctqry = slctqry + "  AND BILLMAST.PT_NO = ? "
                Selectcmd.Parameters.AddWithValue("PT_NO", Pt_no)
            End If
            If BillNo <> "" Then
                ' Bill number is a substring match on the linked OP_NO; for example, '45' matches
                ' an OP_NO such as 'OP12450'.
                slctqry = slctqry + "  AND (SELECT OP_NO FROM OPBILLMAST WHERE OPBILLMAST.OPC_SLNO=Billdetl.Opc_Slno) LIKE '%' || ? || '%'"
                Selectcmd.Parameters.AddWithValue("OP_NO", BillNo)
            End If
            slctqry = slctqry + "  AND BILLMAST.BMC_CANCEL IS NULL "
            slctqry = slctqry + "  AND NVL(BILLDETL.BDC_RADACCEPTED,'N')='N' "
            slctqry = slctqry + "  AND BILLDETL.PD_CODE IN "
            slctqry = slctqry + "   (SELECT PRODESCRIPTION.PD_CODE "
            slctqry = slctqry + "  FROM PRODESCRIPTION, EQUIPMENT_PROCEDUREMAPPING "
            slctqry = slctqry + "  WHERE PRODESCRIPTION.PD_CODE = "
            slctqry = slctqry + "  EQUIPMENT_PROCEDUREMAPPING.PD_CODE "
            slctqry = slctqry + "  AND EQUIPMENT_PROCEDUREMAPPING.EQ_CODE = ? "
            ' EQ_CODE is always bound last because its placeholder sits inside the closing
            ' subquery at the end of the SQL.
            Selectcmd.Parameters.AddWithValue("EQ_CODE", If(MachineCode, ""))
            slctqry = slctqry + "  AND EQUIPMENT_PROCEDUREMAPPING.PROCMARKED = 'Y') "

            Selectcmd.CommandText = slctqry
            Using reader As OleDbDataReader = Selectcmd.ExecuteReader()
                dttemp.Load(reader)
            End Using
            con.Close()
            Return dttemp
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Selectcmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists non-cancelled department issue lines with outlet and item descriptions, highest issue
    ''' number first. The (+) outer joins keep lines whose outlet or item has no match, leaving
    ''' those descriptions null.
    ''' </summary>
    Public Function GetCSSDIssuedKit(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim cmdMaster As New OleDbCommand
        Dim con As New OleDbConnection
        Dim oDataTable As DataTable
        Dim MySearchQuery As String = ""
        oDataTable = New DataTable
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmdMaster.Connection = con

            MySearchQuery = "SELECT D.IMC_OUCODE,D.IM_NO,D.IMD_DATE,D.IT_CODE,D.ITC_BATCHNO,D.ITD_EXPDATE,D.IDN_QTY,D.IDN_AMOUNT, "
            MySearchQuery &= " A.OUC_DESC,M.ITC_DESC  "
            MySearchQuery &= " FROM DEPTISSUEDETL D,Outlet A,MEDDESC M "
            MySearchQuery &= " WHERE    D.IMC_OUCODE=A.OU_CODE(+) "
            MySearchQuery &= "       AND D.IT_CODE=M.IT_CODE(+) "
            MySearchQuery &= "        AND D.IMC_CANCEL='N'  "
            ' A non-blank filter is trimmed and placed after an inserted AND, so callers pass bare
            ' conditions such as "D.IMC_OUCODE='X'". A blank filter adds nothing.
            If sFilterConditions.Trim.Length > 0 Then
                MySearchQuery += "AND " & sFilterConditions.Trim
            End If
            MySearchQuery &= " ORDER BY  D.IM_NO DESC "

            cmdMaster.CommandText = MySearchQuery

            Using reader As OleDbDataReader = cmdMaster.ExecuteReader()
                oDataTable.Load(reader)
            End Using
            con.Close()
            Return oDataTable

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdMaster.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists non-cancelled production entries with the item description and sterilisation-type text
    ''' via outer joins, highest PM_NO first. The filter follows the same rule as GetCSSDIssuedKit:
    ''' it is trimmed and prefixed with AND when non-blank.
    ''' </summary>
    Public Function GetProdcuctionItem(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmdMaster As New OleDbCommand
        Dim oDataTable As DataTable
        oDataTable = New DataTable
        Dim MySearchQuery As String = ""
        Try
            ' As a side effect, this refreshes the class-level sClinicalUser from settings before
            ' querying; that field is shared with the rest of this partial class.
            sClinicalUser = appSettings.GetClinicalUser
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmdMaster.Connection = con
            MySearchQuery = " SELECT  A.PM_NO,A.PMD_DATE,A.PMN_QTY, A.PMD_EXPDATE,A.IT_CODE,A.PMC_BATCHNO,A.PRC_STCODE_CSSD,A.PMN_MRP,A.PMC_CSSDSTATUS, "
            MySearchQuery &= " B.ITC_DESC,C.STC_DESC "
            MySearchQuery &= " FROM PRODUCTIONMAST A,MEDDESC B,STERILISATIONTYPES C  "
            MySearchQuery &= " WHERE     A.IT_CODE=B.IT_CODE(+) "
            MySearchQuery &= "       AND A.PRC_STCODE_CSSD=C.ST_CODE(+) "
            MySearchQuery &= "        AND A.PMC_CANCEL='N'  "

            If sFilterConditions.Trim.Length > 0 Then
                MySearchQuery += "AND " & sFilterConditions.Trim
            End If
            MySearchQuery &= " order by  A.PM_NO desc "
            cmdMaster.CommandText = MySearchQuery
            Using reader As OleDbDataReader = cmdMaster.ExecuteReader
                oDataTable.Load(reader)
            End Using
            con.Close()
            Return oDataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdMaster.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Queues a booking confirmation SMS by inserting a row into smscommon with SMSFLAG 'N' and
    ''' module code WPADB; no message is sent from here. It resolves the hospital name, the
    ''' procedure group name and the doctor name, then picks the template configured for the
    ''' radiology appointment booking module or a built-in default. It fills the template's
    ''' placeholders and stores a JSON summary beside the text. An empty mobile number returns False
    ''' before any database work.
    ''' </summary>
    Public Function CheckAndSendSMSOnBooking(ByVal gMobile As String, ByVal gPatientName As String, ByVal gAppDate As String, ByVal gSlotTime As String, ByVal gProccode As String, ByVal gDoctorCode As String, ByVal gHospitalCode As String) As Boolean
        Dim sql As String = ""
        Dim sDoctorName As String = ""
        Dim sAlias As String = ""
        Dim sDeptName As String = ""
        Dim sSpecialityName As String = ""
        Dim appSettings As New AppSettings
        Dim oTenantHospitalData As DataTable
        Dim oDoctor As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        If gMobile.Trim.Length = 0 Then
            Return False
        End If
        ' A configured short name wins. The database is consulted for the name only when this is
        ' blank.
        Dim sHospitalNanme As String = appSettings.GetHospitalShortName()
        Dim sMSGTemplate As String
        Dim sMessage As String
        Dim sProcName As String
        oTenantHospitalData = New DataTable
        oDoctor = New DataTable
        Dim bstatus As Boolean
        Try

            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim sHospCode As String = ""

            ' The central-hospital flag decides two things: whether the name comes from
            ' MULTIHOSPITAL or HOSPITAL, and whether the template lookup is limited to
            ' gHospitalCode's MH_CODE.
            sql = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM  HOSPITAL "
            cmd.CommandText = sql
            sHospCode = cmd.ExecuteScalar
            If sHospitalNanme.Trim.Length = 0 Then
                ' The one command is reused for every query, and '?' binds by position. Parameters
                ' are therefore cleared before each new statement, so leftovers cannot fill the
                ' wrong placeholder.
                cmd.Parameters.Clear()
                If sHospCode = "Y" Then
                    sql = "SELECT INITCAP(MHC_DESC) FROM MULTIHOSPITAL WHERE MH_CODE= ?"
                    cmd.Parameters.AddWithValue("MH_CODE", If(gHospitalCode, ""))
                Else
                    sql = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                End If
                cmd.CommandText = sql
                sHospitalNanme = cmd.ExecuteScalar
                sHospitalNanme = sHospitalNanme.Trim
            End If
            sql = "Select Initcap(Pgc_Desc) Pgc_Desc From Prodescription,Progroup Where Prodescription.Pg_Code = Progroup.Pg_Code And Pd_Code = ? "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("PD_CODE", If(gProccode, ""))

            cmd.CommandText = sql
            sProcName = cmd.ExecuteScalar.Trim & ""

            sql = "Select INITCAP(DOC_NAME) DOC_NAME,NVL(SALUTATION.SAC_ALIAS,'Dr') SAC_ALIAS,dpc_desc,spc_desc from doctor,SALUTATION,Speciality,Department where"
            sql = sql & " doctor.sp_code=speciality.sp_code and speciality.dp_code=department.dp_code and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) AND  Do_Code= ?"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("DO_CODE", If(gDoctorCode, ""))
            cmd.CommandText = sql
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oDoctor.Load(reader)
            End Using
            ' When the doctor code matches nothing, the name stays empty. Of these fields, only
            ' the doctor name is used later, in the JSON payload.
            If oDoctor.Rows.Count > 0 Then
                sDoctorName = oDoctor.Rows(0).Item("DOC_NAME")
                sAlias = oDoctor.Rows(0).Item("SAC_ALIAS")
                sDeptName = oDoctor.Rows(0).Item("dpc_desc").ToString
                sSpecialityName = oDoctor.Rows(0).Item("spc_desc").ToString
            End If

            ' An aggregate without GROUP BY yields exactly one row. NCount shows whether any
            ' enabled service parameter matched, and MAX picks one remark as the template text.
            sql = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            sql = sql & "from serviceparam,modules "
            sql = sql & "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            cmd.Parameters.Clear()
            If sHospCode = "Y" Then
                sql = sql & " and serviceparam.MH_CODE= ? "
                cmd.Parameters.AddWithValue("MH_CODE", If(gHospitalCode, ""))
            End If
            sql = sql & "and MOC_OPTION='MSS' and MOC_DESC='RADIOLOGY APPOINTMENT BOOKING'"
            cmd.CommandText = sql
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oTenantHospitalData.Load(reader)
            End Using
            If oTenantHospitalData.Rows.Count > 0 Then
                If oTenantHospitalData.Rows(0)("NCount") > 0 Then
                    sMSGTemplate = oTenantHospitalData.Rows(0)("SMSTemplate").ToString().Trim
                Else
                    sMSGTemplate = ""
                End If
            End If
            ' A blank configured template falls back to the built-in text with the four standard
            ' placeholders.
            If sMSGTemplate.Trim.Length = 0 Then
                sMSGTemplate = "Your Clinical Radiology appointment with <PROCEDURE>,<HOSPITAL> on <DATE> at <TIME> is confirmed successfully."
            End If
            ' Replace is case-sensitive here, so only the all-upper and all-lower spellings of
            ' each placeholder are filled. With gSlotTime '10:30', both '<TIME>' and '<time>'
            ' become '10:30', while '<Time>' is left unchanged. '</N>' or '</n>' marks a line
            ' break.
            sMessage = Replace(sMSGTemplate, "<PROCEDURE>", sProcName)
            sMessage = Replace(sMessage, "<procedure>", sProcName)
            sMessage = Replace(sMessage, "<DATE>", gAppDate)
            sMessage = Replace(sMessage, "<date>", gAppDate)
            sMessage = Replace(sMessage, "<TIME>", gSlotTime)
            sMessage = Replace(sMessage, "<time>", gSlotTime)
            sMessage = Replace(sMessage, "<HOSPITAL>", sHospitalNanme)
            sMessage = Replace(sMessage, "<hospital>", sHospitalNanme)
            sMessage = Replace(sMessage, "</N>", vbLf)
            sMessage = Replace(sMessage, "</n>", vbLf)
            ' The JSON is assembled by hand. Only the doctor and hospital names pass through
            ' AppointmentDAL.JsonEscape; the date and time are inserted as given.
            Dim sJsonString As String = ""
            sJsonString = "{"
            sJsonString = sJsonString & """" & "AppDate""" & " : " & """" & gAppDate & """" & ","
            sJsonString = sJsonString & """" & "Time""" & " : " & """" & gSlotTime & """" & ","
            sJsonString = sJsonString & """" & "Doctor""" & " : " & """" & AppointmentDAL.JsonEscape(sDoctorName) & """" & ","
            sJsonString = sJsonString & """" & "Hospital""" & " : " & """" & AppointmentDAL.JsonEscape(sHospitalNanme) & """" & ","
            sJsonString += "}"
            ' The row is stored with SMSFLAG 'N' and the database's current time. MOBILENO,
            ' MESSAGE, MH_CODE and the JSON fill the four placeholders in order.
            sql = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,MH_CODE,SMC_JSONDATA ) "
            sql = sql & " Values (?, ?,'N',SYSDATE,'WPADB','APPOINTMENT BOOKING',?,?) "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("MOBILENO", gMobile)
            cmd.Parameters.AddWithValue("MESSAGE", If(sMessage, ""))
            cmd.Parameters.AddWithValue("MH_CODE", If(gHospitalCode, ""))
            cmd.Parameters.AddWithValue("SMC_JSONDATA", sJsonString)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            bstatus = False
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bstatus = False

        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

        Return bstatus
    End Function
End Class
