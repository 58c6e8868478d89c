' Reads assessment and approximate-calculation data from an Oracle-dialect database (NVL, DECODE,
' (+) outer joins) through OLE DB for one partial class. Each method opens its own connection from
' the AppSettings connection string and builds its SQL text piece by piece. As it adds each "?"
' placeholder it adds the matching positional parameter in the same order. It then returns either
' a scalar (theatre amount, remark setting) or a DataTable loaded from a reader. No state is
' shared between methods. Each one catches any exception, logs it with the method name and the
' current request URL, returns 0 or Nothing, and disposes command and connection in Finally.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Math
Imports System.Web

Partial Public Class PAssessmentDAL

    ''' <summary>
    ''' Returns the summed theatre charge for the given SrCode and RcCode. With a non-blank ScCode,
    ''' scheme rows in SURTHEATERSCHEME/SUROPERATIONSCHEME can override the base
    ''' SURTHEATER/SUROPERATION values. With a blank ScCode, only the base tables are used. Failures
    ''' return 0, so callers cannot tell an error from a genuine zero amount.
    ''' </summary>
    Public Function GetThatreAmount(ByVal SrCode As String, ByVal RcCode As String, ByVal ScCode As String) As Double

        Dim ObjAppSettings As New AppSettings
        Dim ObjDatatable As DataTable
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        ObjDatatable = New DataTable
        Dim sSql As String = ""

        Try
            Dim tAmount As Double = 0
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            Dim sCliniCalUser As String = ObjAppSettings.GetClinicalUser()
            ' A Nothing ScCode throws here, inside the Try, so the call is logged and returns 0
            ' rather than propagating. Whitespace-only codes take the base-table branch.
            If ScCode.Trim.Length > 0 Then
                ' Precedence, outermost first. A non-zero scheme theatre percent (STS.SRN_PER)
                ' applies to the scheme operation amount, falling back to the base operation
                ' amount if that is 0. Otherwise a non-zero scheme theatre amount is used as is.
                ' Otherwise the base theatre percent or amount is used, with the same
                ' operation-amount fallback. Example: STS.SRN_PER=0, STS.SRN_AMOUNT=0,
                ' ST.SRN_PER=10, SOS.SRN_AMOUNT=0, SO.SRN_AMOUNT=5000 gives 10*5000*0.01=500. With
                ' STS.SRN_PER=20 and SOS.SRN_AMOUNT=3000 the result is 600.
                sSql = "  SELECT NVL( sum(DECODE (  "
                sSql += "          NVL (STS.SRN_PER, 0),  "
                sSql += "          0, DECODE (  "
                sSql += "                NVL (STS.SRN_AMOUNT, 0),  "
                sSql += "                0, DECODE (  "
                sSql += "                      NVL (ST.SRN_PER, 0),  "
                sSql += "                      0, NVL (ST.SRN_AMOUNT, 0),  "
                sSql += "                      DECODE (  "
                sSql += "                         NVL (SOS.SRN_AMOUNT, 0),  "
                sSql += "                         0, NVL ( (ST.SRN_PER * SO.SRN_AMOUNT * 0.01), 0),  "
                sSql += "                         NVL ( (ST.SRN_PER * SOS.SRN_AMOUNT * 0.01), 0))),  "
                sSql += "                NVL (STS.SRN_AMOUNT, 0)),  "
                sSql += "          DECODE (NVL (SOS.SRN_AMOUNT, 0),  "
                sSql += "                  0, NVL ( (STS.SRN_PER * SO.SRN_AMOUNT * 0.01), 0),  "
                sSql += "                  NVL ( (STS.SRN_PER * SOS.SRN_AMOUNT * 0.01), 0)))),0)  "
                sSql += "          AMOUNT  "
                sSql += "  FROM SURTHEATER ST,  "
                sSql += "       SUROPERATION SO,  "
                sSql += "       SURTHEATERSCHEME STS,  "
                sSql += "       SUROPERATIONSCHEME SOS  "
                ' The scheme tables are outer-joined, so operation/theatre pairs with no scheme
                ' row still contribute through the base-value fallbacks. Putting (+) on the
                ' SC_CODE filters further down makes the scheme code part of the outer join,
                ' instead of dropping pairs that have no row for that scheme.
                sSql += " WHERE    SO.RC_CODE = SOS.RC_CODE(+)  "
                sSql += "       AND SO.SR_CODE = SOS.SR_CODE(+)  "
                sSql += "      AND ST.RC_CODE=STS.RC_CODE(+)  "
                sSql += "      AND ST.SR_CODE=STS.SR_CODE(+)  "
                sSql += "    AND SO.RC_CODE=ST.RC_CODE  "
                sSql += "    AND SO.SR_CODE=ST.SR_CODE  "
                sSql += "        AND  SO.SR_CODE = ?  "
                ' OLE DB parameters are positional and the "?" names are ignored. Each
                ' AddWithValue must therefore follow its placeholder's position in the text.
                ' ScCode is added twice because it fills two placeholders.
                ObjOleDbCommand.Parameters.AddWithValue("?", SrCode.Trim)
                sSql += " AND SO.RC_CODE =   ?  "
                ObjOleDbCommand.Parameters.AddWithValue("?", RcCode.Trim)
                sSql += " AND SOS.SC_CODE(+) = ?  "
                ObjOleDbCommand.Parameters.AddWithValue("?", ScCode.Trim)
                sSql += " AND STS.SC_CODE(+) = ?  "
                ObjOleDbCommand.Parameters.AddWithValue("?", ScCode.Trim)
            Else
                ' Without a scheme, a zero or null SRN_PER takes the theatre's fixed SRN_AMOUNT.
                ' Otherwise SRN_PER is applied as a percentage of the operation amount. Example:
                ' SRN_PER=15 and SUROPERATION.SRN_AMOUNT=2000 give 2000*15*.01=300. The outer nvl
                ' turns an empty match into 0.
                sSql = "          SELECT nvl(SUM (  "
                sSql += "                  DECODE (NVL (SRN_PER, 0),  "
                sSql += "                          0, NVL (SURTHEATER.SRN_AMOUNT, 0),  "
                sSql += "                          (SUROPERATION.SRN_AMOUNT * SRN_PER * .01))),0)  "
                sSql += "                  AMOUNT  "
                sSql += "          FROM SURTHEATER, SUROPERATION  "
                sSql += "         WHERE     SURTHEATER.SR_CODE = SUROPERATION.SR_CODE  "
                sSql += "       and  SURTHEATER.RC_CODE =SUROPERATION.RC_CODE  "

                sSql += "               AND SURTHEATER.SR_CODE = ?  "
                ObjOleDbCommand.Parameters.AddWithValue("?", SrCode.Trim)
                sSql += "               AND SURTHEATER.RC_CODE = ?  "
                ObjOleDbCommand.Parameters.AddWithValue("?", RcCode.Trim)
            End If

            ObjOleDbCommand.CommandText = sSql
            ' SUM without GROUP BY always yields exactly one row, and the outer NVL makes that
            ' value non-null, so CDbl receives a number even when no rows match.
            tAmount = CDbl(ObjOleDbCommand.ExecuteScalar)
            ObjOleDbConnection.Close()
            Return tAmount

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the MHC_CANCELREMFROMMASTER setting of the multihospital row whose mh_code equals
    ''' the trimmed HoCode. Any failure returns Nothing.
    ''' </summary>
    Public Function GetRemarkPram(ByVal HoCode As String) As String

        Dim ObjAppSettings As New AppSettings
        Dim ObjDatatable As DataTable
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        ObjDatatable = New DataTable

        Dim sSql As String = ""
        Try
            Dim sRemarId As String = ""
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " select MULTIHOSPITAL.MHC_CANCELREMFROMMASTER from multihospital where mh_code=?"
            ObjOleDbCommand.Parameters.AddWithValue("?", HoCode.Trim)
            ObjOleDbCommand.CommandText = sSql
            ' If the column value is a database null, CStr throws and the catch returns Nothing.
            sRemarId = CStr(ObjOleDbCommand.ExecuteScalar)
            ObjOleDbConnection.Close()
            Return sRemarId

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the non-cancelled assessments of one patient in one hospital, oldest first, with
    ''' patient, doctor and status details for display. Every parameter defaults to "", and the
    ''' optional period, room-category and reason-code filters are applied only when non-blank.
    ''' </summary>
    Public Function GetPrevAssHistory(Optional ByVal ptno As String = "", Optional ByVal sPeriodFilter As String = "", Optional ByVal sAdmissionCodeFilter As String = "", Optional ByVal roomcatcode As String = "", Optional ByVal hocode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbCommand As OleDbCommand
        Dim oledbConnection As New OleDbConnection
        oledbCommand = New OleDbCommand
        Dim usergroup As New List(Of UserGroupDto)
        Dim objDt As New DataTable
        Dim querysting As String = ""
        Try
            oledbConnection.ConnectionString = objAppSettings.GetConnectionString
            oledbConnection.Open()
            oledbCommand.Connection = oledbConnection
            querysting = querysting + "SELECT PATIENTASSESSMENT.PAN_CODE, "
            querysting = querysting + "  PATIENTASSESSMENT.PAC_ASSMENTNO, "
            querysting = querysting + "  PATIENTASSESSMENT.PT_NO, "
            querysting = querysting + "  PATIENTASSESSMENT.IP_NO, "
            querysting = querysting + "  INITCAP(SALUTATION.SAC_ALIAS "
            querysting = querysting + "  ||' ' "
            querysting = querysting + "  || PATIENT.PTC_PTNAME) PATIENTNAME, "
            querysting = querysting + "  patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            querysting = querysting + "  PATIENT.PTC_MOBILE PTC_MOBILE, "
            querysting = querysting + "  PATIENTASSESSMENT.PAD_ADDDATE, "
            querysting = querysting + "  TO_CHAR(PATIENTASSESSMENT.PAD_ASMTDATE,'dd/MM/yyyy') AssessmentDate, "
            querysting = querysting + "  PATIENTASSESSMENT.PAC_DOCODE, "
            querysting = querysting + "  'Dr. ' "
            querysting = querysting + "  || INITCAP(DOCTOR.DOC_NAME)                                                                                                                          AS DOCTORNAME, "
            ' Reason codes AD, RC, LI, SI and SR map to readable labels. Any other code yields an
            ' empty label. Pstatus likewise maps only Y and N.
            querysting = querysting + "  DECODE (PAC_ASSREASONCODE, 'AD', 'Admission', 'RC', 'Room Change', 'LI', 'Limit Increased', 'SI', 'Stay Increased', 'SR', 'Surgery Requisition', '') AS AssessmentReason, "
            querysting = querysting + "  PATIENTASSESSMENT.PAN_CODE                                                                                                                           AS assesscode, "
            querysting = querysting + "  TO_CHAR(PATIENTASSESSMENT.PAD_EXADMDATE,'dd/MM/yyyy') EXP_ADMISSIONDATE, "
            querysting = querysting + "  PATIENTASSESSMENT.PAC_ADMREASONCODE, "
            querysting = querysting + "  DECODE(PATIENTASSESSMENT.PAC_ASSESSMENTPENDING,'Y','Pending','N','Completed') AS Pstatus, "
            querysting = querysting + "  NVL(PAC_FINALASSESSMENT,'N') PAC_FINALASSESSMENT, "
            querysting = querysting + "  NVL(PATIENTASSESSMENT.PAN_ESTAMOUNT,'0')PAN_ESTAMOUNT "
            querysting = querysting + "FROM PATIENTASSESSMENT, "
            querysting = querysting + "  DOCTOR, "
            querysting = querysting + "  PATIENT, "
            querysting = querysting + "  SALUTATION "
            ' DOCTOR and SALUTATION are outer-joined, so an assessment with no doctor or
            ' salutation still appears. PATIENT is an inner join, so an assessment without a
            ' patient row is dropped.
            querysting = querysting + "WHERE PATIENTASSESSMENT.PAC_DOCODE = DOCTOR.DO_CODE(+) "
            querysting = querysting + "AND PATIENTASSESSMENT.PT_NO        = PATIENT.PT_NO "
            querysting = querysting + "AND PATIENTASSESSMENT.PAC_CANCEL   ='N' "
            querysting = querysting + "AND PATIENT.SA_CODE                =SALUTATION.SA_CODE(+) "
            ' The hospital code and patient number are always the first two parameters. The
            ' optional filters below add theirs after them in the same order as their
            ' placeholders.
            querysting = querysting + "AND PATIENTASSESSMENT.mh_code      =?  "
            oledbCommand.Parameters.AddWithValue("?", hocode.Trim)
            querysting = querysting + "AND PATIENTASSESSMENT.PT_NO        =?  "
            oledbCommand.Parameters.AddWithValue("?", ptno.Trim)
            Dim sAdmWhereStr As String = ""
            ' sPeriodFilter is appended verbatim after "TRUNC(PAD_ASMTDATE)", so it must be a
            ' complete comparison tail, such as "= TRUNC(SYSDATE)". It adds no parameter.
            If sPeriodFilter.Trim().Length > 0 Or sAdmissionCodeFilter.Trim.Length > 0 Or roomcatcode.Trim.Length > 0 Then
                If sPeriodFilter.Trim().Length > 0 AndAlso sAdmWhereStr.Trim().Length = 0 Then
                    sAdmWhereStr = " AND TRUNC(PAD_ASMTDATE) " & sPeriodFilter.Trim()
                End If

                ' Room category is added before reason code, which matches the placeholder order
                ' in sAdmWhereStr. Swapping these blocks would bind each value to the wrong
                ' column.
                If (roomcatcode.Trim.Length > 0) Then
                    sAdmWhereStr = sAdmWhereStr & " AND PAC_ROOMCATCODE=? "
                    oledbCommand.Parameters.AddWithValue("?", roomcatcode.Trim())
                End If
                If (sAdmissionCodeFilter.Trim.Length > 0) Then
                    If sAdmWhereStr.Trim.Length > 0 Then
                        sAdmWhereStr = sAdmWhereStr & "AND PAC_ASSREASONCODE = ? "
                    Else
                        sAdmWhereStr = sAdmWhereStr & "AND PAC_ASSREASONCODE = ? "
                    End If
                    oledbCommand.Parameters.AddWithValue("?", sAdmissionCodeFilter.Trim)
                End If
                ' Every fragment ends with a trailing space. This is why "AND PAC_ASSREASONCODE"
                ' and the "ORDER BY" below can start without a leading space.
                querysting = querysting + sAdmWhereStr
            End If


            ' Rows come back in ascending PAD_ADDDATE order, so the earliest assessment is first.
            querysting = querysting + "ORDER BY PATIENTASSESSMENT.PAD_ADDDATE"
            oledbCommand.CommandText = querysting
            Using dr As OleDbDataReader = oledbCommand.ExecuteReader
                objDt.Load(dr)
            End Using
            oledbConnection.Close()
            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns approximate-calculation header rows from IPAPPROXMAST with doctor, department,
    ''' customer and user names. Rows are selected by patient and IP number when both are non-blank,
    ''' otherwise by the IAC_SLNO in Slno.
    ''' </summary>
    Public Function GetApproxCalculationDataView(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal Slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbCommand As OleDbCommand
        Dim oledbConnection As New OleDbConnection
        oledbCommand = New OleDbCommand
        Dim objDt As New DataTable
        Dim querysting As String = ""

        Try
            oledbConnection.ConnectionString = objAppSettings.GetConnectionString
            oledbConnection.Open()
            oledbCommand.Connection = oledbConnection
            querysting = "SELECT IPD_FROM, "
            querysting = querysting + "  IPD_DATE, "
            querysting = querysting + "  IPD_UPTO IPD_UPTO, "
            querysting = querysting + "  PT_NO, "
            querysting = querysting + "  IP_NO ,IPN_GROSS, "
            querysting = querysting + "  IPN_NETAMT, "
            ' The doctor name comes from a scalar subquery. Because Oracle's || ignores nulls, a
            ' missing doctor still gives the text 'Dr. '.
            querysting = querysting + "  'Dr. ' "
            querysting = querysting + "  || "
            querysting = querysting + "  (SELECT Doc_Name FROM doctor WHERE doctor.do_code=IPAPPROXMAST.DO_CODE "
            querysting = querysting + "  ) DOCTOR, "
            querysting = querysting + "  IAC_SLNO,initcap(CUSTOMER.CUC_NAME) CUC_NAME, "
            querysting = querysting + "  DEPARTMENT.DPC_DESC ,nvl(IPN_GROSS,0) IPN_GROSS,nvl(IPN_NETAMT,0) IPN_NETAMT,(select usc_name from users  where US_CODE=IPAPPROXMAST.US_CODE) usc_name,"
            querysting = querysting + "  nvl(IPN_OTHER,0) IPN_OTHER,nvl(IPN_TOTCOPAYMENT,0) IPN_TOTCOPAYMENT,nvl(IPN_ADVANCE,0) IPN_ADVANCE,nvl(IPN_PTPAYABLE,0) IPN_PTPAYABLE,nvl(IPN_CREDIT,0) IPN_CREDIT,nvl(IPN_DISCOUNT,0) IPN_DISCOUNT,nvl(IPN_NONINSURED,0) IPN_NONINSURED "
            querysting = querysting + "FROM IPAPPROXMAST, "
            querysting = querysting + "  DOCTOR, "
            querysting = querysting + "  speciality, "
            querysting = querysting + "  DEPARTMENT,CUSTOMER "
            ' The chain of outer joins doctor → speciality → department, plus customer, keeps a
            ' header row even when any link in the chain is missing.
            querysting = querysting + "WHERE IPAPPROXMAST.DO_CODE=DOCTOR.DO_CODE(+) "
            querysting = querysting + "AND DOCTOR.SP_CODE        =SPECIALITY.SP_CODE(+) "
            querysting = querysting + "AND speciality.dp_code    =department.dp_code(+) "
            querysting = querysting + "AND IPAPPROXMAST.CU_CODE    =CUSTOMER.CU_CODE(+) "
            ' Both numbers must be non-blank to filter by patient. If either is blank, the Slno
            ' branch is used instead, and it binds "" when Slno is omitted. "And" evaluates both
            ' sides, so a Nothing argument throws and the method returns Nothing.
            If PtNo.Trim.Length > 0 And IpNo.Trim.Length > 0 Then
                querysting = querysting + "and  PT_NO=? "
                oledbCommand.Parameters.AddWithValue("?", PtNo.Trim)
                querysting = querysting + "AND IP_NO  =? "
                oledbCommand.Parameters.AddWithValue("?", IpNo.Trim)
            Else
                querysting = querysting + "and IAC_SLNO  =? "
                oledbCommand.Parameters.AddWithValue("?", Slno.Trim)
            End If
            ' The latest IPD_UPTO comes first.
            querysting = querysting + "ORDER BY IPD_UPTO DESC"
            oledbCommand.CommandText = querysting
            Using dr As OleDbDataReader = oledbCommand.ExecuteReader
                objDt.Load(dr)
            End Using
            oledbConnection.Close()
            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one admission's bed number, patient type, MLC flag (defaulting to 'N'), a composed
    ''' display name and address fields for the given IP number.
    ''' </summary>
    Public Function GetIpDetails(ByVal IpNop As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbCommand As OleDbCommand
        Dim oledbConnection As New OleDbConnection
        oledbCommand = New OleDbCommand

        Dim objDt As New DataTable
        Dim querysting As String = ""

        Try
            oledbConnection.ConnectionString = objAppSettings.GetConnectionString
            oledbConnection.Open()
            oledbCommand.Connection = oledbConnection
            querysting = "SELECT BED.BDC_NO, "
            querysting = querysting + "  PATTYPE.PTC_DESC,nvl(IPC_MLC,'N')IPC_MLC ,"
            ' The display name is built as salutation alias, space, name, "-", age, "Y", "-", sex.
            ' For example "Mr <name>-34Y-M". A missing age becomes 0 and a missing sex becomes
            ' 'O'.
            querysting = querysting + "  (SELECT salutation.SAC_ALIAS "
            querysting = querysting + "  FROM SALUTATION "
            querysting = querysting + "  WHERE salutation.sa_code=ipadmiss.sa_code "
            querysting = querysting + "  ) "
            querysting = querysting + "  ||' ' "
            querysting = querysting + "  || PTC_PTNAME "
            querysting = querysting + "  ||'-' "
            querysting = querysting + "  || NVL(PTN_YEARAGE,0) "
            querysting = querysting + "  ||'Y' "
            querysting = querysting + "  ||'-' "
            querysting = querysting + "  || NVL(PTC_SEX,'O') name, "
            querysting = querysting + "  PTC_LOADD3 "
            querysting = querysting + "  ||' , ' "
            querysting = querysting + "  ||PTC_LOADD4 address, "
            querysting = querysting + "  PTC_LOADD2 IPC_PRADD2, "
            querysting = querysting + "  PTC_LOADD1 IPC_PRADD1 "
            querysting = querysting + "FROM ipadmiss, "
            querysting = querysting + "  bed, "
            querysting = querysting + "  PATTYPE "
            ' BED is an inner join, so an admission whose bd_code has no bed row returns an empty
            ' table. PATTYPE is outer-joined, so an unknown type only leaves PTC_DESC null.
            querysting = querysting + "WHERE ipadmiss.bd_code=BED.BD_CODE "
            querysting = querysting + "AND ipadmiss.ptc_type =PATTYPE.ptc_type(+)"
            querysting = querysting + "AND ipadmiss.IP_no=?"
            oledbCommand.Parameters.AddWithValue("?", IpNop.Trim)
            oledbCommand.CommandText = querysting
            Using dr As OleDbDataReader = oledbCommand.ExecuteReader
                objDt.Load(dr)
            End Using
            oledbConnection.Close()
            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every IPAPPROXDETL column for one IAC_SLNO, ordered by BMD_DATE.
    ''' </summary>
    Public Function GetApproxCalculationDetailDataView(ByVal Slno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbCommand As OleDbCommand
        Dim oledbConnection As New OleDbConnection
        oledbCommand = New OleDbCommand
        Dim objDt As New DataTable
        Dim querysting As String = ""

        Try
            oledbConnection.ConnectionString = objAppSettings.GetConnectionString
            oledbConnection.Open()
            oledbCommand.Connection = oledbConnection
            querysting = "select * from IPAPPROXDETL where IAC_SLNO=? order by BMD_DATE asc "
            ' Substituting "" for Nothing keeps the bound value a string. A Nothing Slno then
            ' simply matches no rows.
            oledbCommand.Parameters.AddWithValue("?", If(Slno, ""))
            oledbCommand.CommandText = querysting
            Using dr As OleDbDataReader = oledbCommand.ExecuteReader
                objDt.Load(dr)
            End Using
            oledbConnection.Close()
            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the same detail rows as GetApproxCalculationDetailDataView but with an explicit
    ''' column list. Numeric rate, discount, quantity, amount and refund columns are defaulted to 0
    ''' so callers can do arithmetic without null checks.
    ''' </summary>
    Public Function GetApproximateCalculationDetailDataView(ByVal Slno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbCommand As OleDbCommand
        Dim oledbConnection As New OleDbConnection
        oledbCommand = New OleDbCommand
        Dim objDt As New DataTable
        Dim querysting As String = ""

        Try
            oledbConnection.ConnectionString = objAppSettings.GetConnectionString
            oledbConnection.Open()
            oledbCommand.Connection = oledbConnection
            querysting = "SELECT IAC_SLNO, "
            querysting = querysting + "  IN_NO , "
            querysting = querysting + "  IDN_ROWSLNO, "
            querysting = querysting + "  MOC_CODE , "
            querysting = querysting + "  DO_CODE , "
            querysting = querysting + "  BD_CODE , "
            querysting = querysting + "  BDC_NO , "
            querysting = querysting + "  OCCPBY , "
            querysting = querysting + "  HURLY, "
            querysting = querysting + "  ONEDAYRENT, "
            querysting = querysting + "  ROOMFROM_DATE, "
            querysting = querysting + "  ROOMTO_DATE, "
            querysting = querysting + "  BM_NO, "
            querysting = querysting + "  BMC_CNT, "
            querysting = querysting + "  BMC_SLNO, "
            querysting = querysting + "  BMD_DATE, "
            querysting = querysting + "  PC_CODE, "
            querysting = querysting + "  PC_DESCRIPTION, "
            querysting = querysting + "  ITC_DESC, "
            querysting = querysting + "  NVL(ITN_RATE,0)ITN_RATE, "
            querysting = querysting + "  NVL(ITN_DISPER,0)ITN_DISPER, "
            querysting = querysting + "  NVL(ITN_DISAMOUNT,0)ITN_DISAMOUNT, "
            querysting = querysting + "  ITC_BATCHNO, "
            querysting = querysting + "  ITD_EXPDATE, "
            querysting = querysting + "  NVL(QTY,0)QTY, "
            querysting = querysting + "  NVL(LOOSE,0)LOOSE, "
            querysting = querysting + "  NVL(ITN_AMOUNT,0)ITN_AMOUNT, "
            querysting = querysting + "  ITC_CANCEL, "
            querysting = querysting + "  RPC_SCHEME, "
            querysting = querysting + "  RPN_COPAYMENTPER, "
            querysting = querysting + "  RPN_COPAYMENT, "
            querysting = querysting + "  LB_CODE, "
            querysting = querysting + "  OU_CODE, "
            querysting = querysting + "  ORIGINAL_OUCODE, "
            querysting = querysting + "  US_CODE, "
            querysting = querysting + "  EDUSER_CODE, "
            querysting = querysting + "  EDITDATE, "
            querysting = querysting + "  NVL(ITC_REFQTY,0)ITC_REFQTY, "
            querysting = querysting + "  NVL(ITC_REFAMT,0)ITC_REFAMT, "
            querysting = querysting + "  VISIT_TYPE, "
            querysting = querysting + "  SR_CODE, "
            querysting = querysting + "  IAC_PKCODE, "
            querysting = querysting + "  ORDERNO, "
            querysting = querysting + "  IAC_RMDAYS "
            querysting = querysting + "FROM IPAPPROXDETL "
            querysting = querysting + "WHERE  IAC_SLNO=? "
            oledbCommand.Parameters.AddWithValue("?", If(Slno, ""))
            ' Rows are grouped by ORDERNO, then by description, then by date, unlike the date-only
            ' order of the other detail query.
            querysting = querysting + "ORDER BY orderno, "
            querysting = querysting + "  pc_description, "
            querysting = querysting + "  BMD_DATE ASC"
            oledbCommand.CommandText = querysting
            Using dr As OleDbDataReader = oledbCommand.ExecuteReader
                objDt.Load(dr)
            End Using
            oledbConnection.Close()
            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the default assessment room category code and description. It first reads the
    ''' HOC_CENTRALHOSPITAL flag, and then chooses which multihospital row to use. The same command
    ''' object runs both queries.
    ''' </summary>
    Public Function GetDefaultRoomCategoryForDoctorEntry(ByVal mhCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbCommand As OleDbCommand
        Dim oledbConnection As New OleDbConnection
        oledbCommand = New OleDbCommand
        Dim objDt As New DataTable
        Dim querysting As String = ""
        Try
            oledbConnection.ConnectionString = objAppSettings.GetConnectionString
            oledbConnection.Open()
            oledbCommand.Connection = oledbConnection
            ' This first query has no parameters. ExecuteScalar takes the flag from the first row
            ' the database returns.
            querysting = " select hospital.HOC_CENTRALHOSPITAL FROM hospital"
            oledbCommand.CommandText = querysting
            Dim sCentralHoCode As String = ""
            ' Convert.ToString turns Nothing (no row) and DBNull into "". Every value other than
            ' exactly "Y" falls through to the hospital-join query.
            sCentralHoCode = Convert.ToString(oledbCommand.ExecuteScalar)
            If sCentralHoCode = "Y" Then
                ' Only a central hospital with a non-blank mhCode looks up that specific
                ' multihospital. The parameter is added after the flag query has run, so that
                ' query is unaffected.
                If mhCode.Trim.Length > 0 Then
                    querysting = "SELECT MHC_DEFASSESSMENTROOMCATEGORY, "
                    querysting += "  roomcategory.rcc_desc "
                    querysting += "FROM multihospital, "
                    querysting += "  roomcategory "
                    querysting += "WHERE multihospital.MHC_DEFASSESSMENTROOMCATEGORY=roomcategory.rc_code and  mh_code=?  "
                    oledbCommand.Parameters.AddWithValue("?", mhCode.Trim)
                Else
                    ' Without an mhCode, the multihospital row whose mh_code equals the hospital's
                    ' HO_CODE is used.
                    querysting = "SELECT MHC_DEFASSESSMENTROOMCATEGORY, "
                    querysting += "  roomcategory.rcc_desc "
                    querysting += "FROM multihospital, "
                    querysting += "  roomcategory,hospital "
                    querysting += "WHERE multihospital.MHC_DEFASSESSMENTROOMCATEGORY=roomcategory.rc_code and  multihospital.mh_code= hospital.HO_CODE  "
                End If
            Else
                querysting = "SELECT MHC_DEFASSESSMENTROOMCATEGORY, "
                querysting += "  roomcategory.rcc_desc "
                querysting += "FROM multihospital, "
                querysting += "  roomcategory,hospital "
                querysting += "WHERE multihospital.MHC_DEFASSESSMENTROOMCATEGORY=roomcategory.rc_code and  multihospital.mh_code= hospital.HO_CODE  "

            End If

            oledbCommand.CommandText = querysting
            Using dr As OleDbDataReader = oledbCommand.ExecuteReader
                objDt.Load(dr)
            End Using
            oledbConnection.Close()
            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close runs here as well as in the Try, so the connection is closed on both success
            ' and failure before it is disposed.
            oledbConnection.Close()
            oledbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function
End Class
