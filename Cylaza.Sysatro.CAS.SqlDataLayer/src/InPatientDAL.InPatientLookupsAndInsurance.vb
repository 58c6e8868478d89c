' Read-only lookups for in-patient screens: pickup containers, procedure request numbers,
' in-patient number checks, credit limits, insurance details, pharmacies and the front-desk
' admission list. Every method opens its own OleDb connection from
' AppSettings.GetConnectionString, runs one SQL statement, and disposes the command and connection
' in Finally, so calls share no connection or state. Values are bound through positional ?
' markers, which OleDb fills in the order parameters are added, whatever their names. Failures are
' logged through SaveTextToFile with HttpContext.Current.Request.RawUrl and come back as Nothing
' or an empty string rather than an exception. Two methods limit their rows to the HoCode value
' held in the current session.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreLayer

Partial Public Class InPatientDAL

    ''' <summary>
    ''' Returns active pickup containers ordered by container name, or Nothing after logging if the
    ''' query fails.
    ''' </summary>
    Public Function GetContainers() As DataTable
        Dim dt As New DataTable
        Dim _ApplicationSettings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _Sql As String = ""

        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            ' Ppc_Code holds the code alone when the colour is null or the literal N, and
            ' "code,colour" otherwise; code C1 with colour Red comes back as C1,Red, so anyone
            ' needing the bare code has to split on the comma.
            _Sql = "SELECT Decode(Nvl(Pickupcontainers.Ppc_Color,'N'),'N',Pickupcontainers.Ppc_Code,Pickupcontainers.Ppc_Code || ',' || Pickupcontainers.Ppc_Color) Ppc_Code, "
            _Sql += "  PICKUPCONTAINERS.PPC_CONTAINER  "
            _Sql += "  FROM  PICKUPCONTAINERS "
            _Sql += " WHERE PICKUPCONTAINERS.PPC_STATUS='Y'"
            _Sql += "  ORDER BY  PICKUPCONTAINERS.PPC_CONTAINER ASC "

            cmd.CommandText = _Sql
            Using dr = cmd.ExecuteReader

                dt.Load(dr)

            End Using

            Return dt
        Catch ex As Exception
            ' The log entry records the declaring type, the method name, the exception message and
            ' the request URL; reading Request.RawUrl needs a current HttpContext, so this handler
            ' expects to run inside a web request.
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after success, failure and the early Return alike, closing the connection
            ' opened in the Try.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function GEN_PROCD_REQ_SLNO for a procedure request serial keyed by the
    ''' current calendar year and MHCode, and returns it as text, or Nothing after logging on error.
    ''' </summary>
    Public Function GetProcedureReqNumber(ByVal MHCode As String) As String
        Dim _ApplicationSettings As New AppSettings
        Dim intYear As Integer
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _Sql As String = ""
        ' The year comes from the web server's clock, not the database's, and is sent as its
        ' four-digit string form.
        intYear = DateTime.Now.Year
        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            _Sql = "SELECT GEN_PROCD_REQ_SLNO(?,?) FROM DUAL"

            cmd.CommandText = _Sql
            ' Parameters must follow the marker order: year first, then MHCode; a Nothing MHCode
            ' is sent as an empty string.
            cmd.Parameters.AddWithValue("?", CStr(intYear))
            cmd.Parameters.AddWithValue("?", If(MHCode, ""))
            Return cmd.ExecuteScalar.ToString

        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever CHK_IPNO_DUPL yields for the number, converted to String on return; the
    ''' database function decides what that value means. On error it returns an empty string, not
    ''' Nothing as the DataTable lookups do.
    ''' </summary>
    Public Function CheckINPatientExist(ByVal InpatientNo As String) As String
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _ApplicationSettings As New AppSettings
        Dim _Sql As String = ""
        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            _Sql = " select CHK_IPNO_DUPL(?) from dual "
            cmd.CommandText = _Sql
            cmd.Parameters.AddWithValue("?", If(InpatientNo, ""))
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the FIND_IPNO result for a patient code, converted to String; a Nothing code is sent
    ''' as an empty string, and errors also give an empty string.
    ''' </summary>
    Public Function FindInPatientNo(ByVal PatientCode As String) As String
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _ApplicationSettings As New AppSettings
        Dim _Sql As String = ""
        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            _Sql = " select FIND_IPNO(?) from dual "
            cmd.CommandText = _Sql
            cmd.Parameters.AddWithValue("?", If(PatientCode, ""))
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar returns only the first column of the first row, so the result is CREDIT_LIMIT
    ''' and the NVL-wrapped CREDIT_GIVEN column is not returned. With no IPCREDITLIMIT row for the
    ''' number the result is Nothing, the same as on error.
    ''' </summary>
    Public Function GetCreditLimit(ByVal InPatientCode As String) As String
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _ApplicationSettings As New AppSettings

        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            Dim _Sql As String = "SELECT "
            _Sql += "CREDIT_LIMIT,"
            _Sql += " nvl ( CREDIT_GIVEN , 0 )"

            _Sql += " FROM IPCREDITLIMIT"
            _Sql += " WHERE IP_NO = ?"

            cmd.CommandText = _Sql
            cmd.Parameters.AddWithValue("?", If(InPatientCode, ""))
            Return cmd.ExecuteScalar

        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the admission's insurance serial, with NVL turning a missing serial into 0, and can
    ''' be narrowed to one scheme code; on error it returns an empty string.
    ''' </summary>
    Public Function getInPatientInsurNo(ByVal InPatientNo As String, Optional ByVal ScCode As String = "") As String
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _ApplicationSettings As New AppSettings
        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' ip_no is bound before the optional sc_code clause is appended, so the values line up
            ' with the markers in text order; with ScCode empty there is one marker and one
            ' parameter.
            Dim _Sql As String = "select nvl(ins_slno,0) from ipadmiss where ip_no = ?"
            cmd.Parameters.AddWithValue("?", If(InPatientNo, ""))
            If ScCode <> "" Then
                _Sql += " AND sc_code = ?"
                cmd.Parameters.AddWithValue("?", ScCode)
            End If
            cmd.CommandText = _Sql
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the admission's scheme, co-payment and discount authority and category details as a
    ''' DataTable, or Nothing after logging on error.
    ''' </summary>
    Public Function InsuranceScheme(ByVal InPatientCode As String, Optional ByVal InsurSlno As String = "") As DataTable
        Dim _ApplicationSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _Sql As String = ""
        dt = New DataTable
        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            _Sql = "SELECT"
            _Sql += " ipadmiss.sa_code,"
            _Sql += " ipadmiss.sc_code scCode,"
            _Sql += " ipadmiss.ins_slno InsurSlno,"
            ' This column has no alias, so callers must read it by position or by the name the
            ' provider generates; a null status reads as '-'.
            _Sql += " nvl ( ipadmiss.IPC_STATUS , '-' ),"
            _Sql += " schememast.scc_desc SchemeDesc,"
            ' Co-payment defaults to 0 percent and basis 'N' when the admission has no linked
            ' insurance row.
            _Sql += " nvl(patinsurance.IP_COPAYMENTPER,0) CoPayPrsnt ,"
            _Sql += " nvl (patinsurance.IP_COPERBASEDON , 'N' ) CoPayBasedOn, "
            _Sql += " SCC_IPVSDACODE,DAC_DESC, "
            _Sql += " SCC_IPVSDCCODE,DCC_DESC "
            _Sql += " FROM ipadmiss,schememast,patinsurance,DISCOUNTAUTHORITY,DISCOUNTCATEGORY "
            _Sql += " WHERE ipadmiss.ip_no = ?"
            cmd.Parameters.AddWithValue("?", If(InPatientCode, ""))
            ' The (+) outer joins keep the admission row even when it has no scheme, insurance,
            ' discount authority or discount category; the missing columns come back null.
            _Sql += " AND ipadmiss.sc_code =schememast.sc_code(+) "
            _Sql += " AND ipadmiss.INS_SLNO =patinsurance.INS_SLNO(+)"
            _Sql += " AND schememast.SCC_IPVSDACODE=DISCOUNTAUTHORITY.DA_CODE(+)"
            _Sql += " AND schememast.SCC_IPVSDCCODE=DISCOUNTCATEGORY.DC_CODE(+)"
            ' The InsurSlno comparison has no (+), so when it is given, a row survives only if the
            ' admission's linked insurance serial equals it; its parameter is added after ip_no to
            ' match the marker order.
            If InsurSlno <> "" Then
                _Sql += " AND patinsurance.INS_SLNO = ?"
                cmd.Parameters.AddWithValue("?", InsurSlno)
            End If

            cmd.CommandText = _Sql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active pharmacies for the head-office code in Session("HoCode"), ordered by name, with
    ''' OU_CODE exposed as OutLetCode; a missing session value is converted to an empty string
    ''' before binding.
    ''' </summary>
    Public Function GetAllPharmacies() As DataTable
        Dim dt As New DataTable
        Dim _ApplicationSettings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _Sql As String = ""

        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            _Sql = "SELECT PHARMACY.PH_CODE,"
            _Sql += "  PHARMACY.PHC_NAME,"
            _Sql += "PHARMACY.OU_CODE OutLetCode"
            _Sql += "  FROM PHARMACY "
            _Sql += " WHERE PHC_STATUS='Y' "

            _Sql += " AND PRC_MHCODE = ? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            _Sql += "  ORDER BY  PHARMACY.PHC_NAME ASC "

            cmd.CommandText = _Sql
            Using dr = cmd.ExecuteReader

                dt.Load(dr)

            End Using

            Return dt
        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the front-desk admission grid for the current session's head office, joining patient,
    ''' doctor, bed, insurance, billing and assessment data, ordered by admission time, doctor and
    ''' patient name; returns Nothing after logging on error.
    ''' </summary>
    Public Function GetInPatientListFrontDesk(Optional ByVal _filter As String = "") As DataTable
        Dim _ApplicationSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim _Sql As String = ""
        dt = New DataTable
        Try
            cn.ConnectionString = _ApplicationSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            _Sql = "   SELECT PATIENTASSESSMENT.PAN_CODE,PATIENTASSESSMENT.PAC_ASSMENTNO,IPADMISS.IP_NO, "
            _Sql += "         TO_CHAR (IPADMISS.IPD_DATE, 'dd/MM/yyyy hh:mi:ss am') IPD_DATE, "
            _Sql += "         IPADMISS.PT_NO pt_no, "
            _Sql += "         patient.PTC_EMPID EmployeeID, "
            _Sql += "         Patient.PTC_MOBILE, "
            _Sql += "         patient.PTC_LOPHONE, "
            _Sql += "         patient.PTC_LOADD1, "
            _Sql += "         INITCAP (occupation.OCC_DESC) Occupation, "
            _Sql += "         patient.OC_CODE OccupationCode, "
            _Sql += "         patinsurance.INS_POLICYNO policyno, "
            _Sql += "         TO_CHAR (patinsurance.IND_PTO, 'dd/mm/yyyy') enddate, "
            _Sql += "         INITCAP (insurancemaster.INC_DESC) insurance, "
            _Sql += "         INITCAP ( "
            _Sql += "               REPLACE (SALUTATION.SAC_ALIAS, '.', '') "
            _Sql += "            || '. ' "
            _Sql += "            || IPADMISS.PTC_PTNAME) "
            _Sql += "            PatientName, "
            _Sql += "         patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            _Sql += "         IPADMISS.IPD_DISC, "
            _Sql += "         IPADMISS.IPD_DATE AdmitDate, "
            _Sql += "         IPADMISS.IPC_STATUS, "
            ' difdays counts whole days. With no discharge status it is today minus the admission
            ' date; otherwise it is the discharge date minus the admission date, both cut to the
            ' day through TO_CHAR/TO_DATE. A patient admitted on the 1st and discharged on the 5th
            ' gives 4.
            _Sql += "         DECODE ( "
            _Sql += "            IPADMISS.IPC_STATUS, "
            _Sql += "            NULL, TO_NUMBER ( "
            _Sql += "                     TRUNC (SYSDATE) "
            _Sql += "                     - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd/mm/yyyy'), "
            _Sql += "                                'dd-mm-yyyy')), "
            _Sql += "            TO_NUMBER ( "
            _Sql += "               TO_DATE (TO_CHAR (IPADMISS.IPD_DISC, 'dd/mm/yyyy'), "
            _Sql += "                        'dd-mm-yyyy') "
            _Sql += "               - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd/mm/yyyy'), "
            _Sql += "                          'dd/mm/yyyy'))) "
            _Sql += "            difdays, "
            _Sql += "                 ipadmiss.do_Code,  INITCAP (admnreason.rsc_desc) Reason,"
            ' DischargeDate stays blank while IPD_DISC is null and otherwise shows the date as
            ' dd/mm/yyyy.
            _Sql += "         DECODE (IPADMISS.IPD_DISC, NULL, '',  to_char(IPADMISS.IPD_DISC,'dd/mm/yyyy') ) "
            _Sql += "         as DischargeDate, "
            _Sql += "         TRIM (bed.bdc_no) BedNo, "
            _Sql += "         INITCAP (ROOMTYPE.RTC_DESC) RoomType, "
            _Sql += "         INITCAP (doctor.doc_name) DoctorName, "
            _Sql += "         INITCAP (admnreason.rsc_desc) Reason, "
            _Sql += "         admnreason.rs_code, "
            _Sql += "         ipadmiss.sa_code, "
            _Sql += "         NVL (IPC_DICREQSTATUS, 'N') IsDischargeReq, "
            _Sql += "         NVL (ptc_precautionalert, 'N') IsPrecautionAlert, "
            _Sql += "         ipadmiss.PTN_DAYAGE, "
            _Sql += "         ipadmiss.PTN_MONTHAGE, "
            _Sql += "         ipadmiss.PTN_YEARAGE, "

            ' Age shows only the largest non-zero unit: years if set, else months, else days. Year
            ' 0, month 3 and day 12 gives "3 M", and all three zero gives an empty value.
            _Sql += "          decode(nvl(ipadmiss.PTN_YEARAGE,0),0, "
            _Sql += "         decode(nvl(ipadmiss.PTN_MONTHAGE,0),0, "
            _Sql += "          decode(nvl(ipadmiss.PTN_DAYAGE,0),0,'',ipadmiss.PTN_DAYAGE || ' D') "
            _Sql += "         ,ipadmiss.PTN_MONTHAGE || ' M') "
            _Sql += "          ,ipadmiss.PTN_YEARAGE || ' Y') Age , "

            ' Sex codes M, F, T and O map to labels; any other code, including null, falls through
            ' to Other.
            _Sql += "         DECODE (Patient.PTC_SEX, 'M', 'Male','F', 'Female','T','Transgender','O','Other','Other') PTC_SEX  ,"
            _Sql += "         INITCAP (nurstation.NSC_DESC) as ns, "
            _Sql += "         INITCAP (CUSTOMER.CUC_NAME) as CUSTOMERNAME,"

            ' creditlimit is taken from the bill's DMN_CREDIT, not from IPCREDITLIMIT.
            ' balencelimitedamt subtracts without NVL, so it is null whenever either IPCREDITLIMIT
            ' value is null.
            _Sql += "         DISBILLMAST.DMN_CREDIT as creditlimit, "
            _Sql += "         IPCREDITLIMIT.CREDIT_GIVEN as creditgiven, "
            _Sql += "         ( IPCREDITLIMIT.CREDIT_LIMIT-IPCREDITLIMIT.CREDIT_GIVEN) as balencelimitedamt,  "

            _Sql += "         PATIENTASSESSMENT.PAN_PNROOMDAYS as estimateddays, "
            ' advanceamount is always the constant 0 in this query.
            _Sql += "         (0) as advanceamount, "
            _Sql += "         DISBILLMAST.DMN_NETAMT as netamount, "
            _Sql += "         DISBILLMAST.DMN_PTPAYABLE as patientpayable, "
            ' pfromdate joins the policy start and end dates as "from To to"; when both are null
            ' the concatenation is empty and so is the column.
            _Sql += "         decode(TO_CHAR (patinsurance.IND_PFDATE, 'dd/mm/yyyy')||to_char(patinsurance.IND_PTO, 'dd/MM/yyyy'),'','',TO_CHAR (patinsurance.IND_PFDATE, 'dd/mm/yyyy')||' To '||to_char(patinsurance.IND_PTO, 'dd/MM/yyyy')) as  pfromdate, "

            ' A null or unlisted discharge status reads 'Present IP patient'; paymode gives null
            ' for a bill mode outside the four listed codes.
            _Sql += "decode(IPADMISS.IPC_STATUS,'R','Recovered','E','Expired','Q','Discharge On Request','U','Unchanged','D','Diagnosis Only','A','Absconded','T','Autopsy','H','Transfer to Other Hospital','O','Others','Present IP patient') as disstatus,"
            _Sql += "decode(DISBILLMAST.DMC_CACR,'C','Cash','R','Credit','M','Complimentary','O','OP Credit') as paymode ,Initcap(PATTYPE.PTC_DESC) PTC_DESC,Initcap(REGION.RGC_DESC)RGC_DESC,Initcap(SPECIALITY.SPC_DESC)SPC_DESC, "
            ' Each address line is followed by ", " only when that line is present, so a null line
            ' adds no separator of its own.
            _Sql += "INITCAP (patient.PTC_PRADD1)"
            _Sql += "|| DECODE ( patient.PTC_PRADD1, NULL, '', ', ')"
            _Sql += "||  INITCAP (patient.PTC_PRADD2)"
            _Sql += "|| DECODE ( patient.PTC_PRADD2, NULL, '', ', ')"
            _Sql += "||  INITCAP (patient.PTC_PRADD3)"
            _Sql += "|| DECODE ( patient.PTC_PRADD3, NULL, '', ', ')"
            _Sql += "|| INITCAP (patient.PTC_PRADD4)"
            _Sql += "     PtAddress,"

            _Sql += "      INITCAP (patient.PTC_LOADD1)"
            _Sql += "|| DECODE ( patient.PTC_LOADD1, NULL, '', ', ')"
            _Sql += "||  INITCAP (patient.PTC_LOADD2)"
            _Sql += "|| DECODE ( patient.PTC_LOADD2, NULL, '', ', ')"
            _Sql += "||  INITCAP (patient.PTC_LOADD3)"
            _Sql += "|| DECODE ( patient.PTC_LOADD3, NULL, '', ', ')"
            _Sql += "||  INITCAP (patient.PTC_LOADD4)"
            _Sql += "     PtLocalAddress,INITCAP (ORGANISATION.ORC_DESC) ORC_DESC,  "
            ' ByStanderBed and BystanderRoom each gather, for this admission, the RMALL
            ' allocations occupied by 'B' and not yet released, join the bed numbers or room types
            ' with commas and trim the last comma. Two such beds B1 and B2 give "B1,B2"; none
            ' gives null.
            _Sql += "  (SELECT rtrim (XMLAGG(XMLELEMENT(E,BED.BDC_NO "
            _Sql += "    ||',')).EXTRACT('//text()'), ',' ) BedNo "
            _Sql += "  FROM ROOMTYPE, "
            _Sql += "    BED, "
            _Sql += "    RMALL "
            _Sql += "  WHERE ROOMTYPE.RT_CODE    = BED.rt_code "
            _Sql += "  AND BED.BD_CODE           = RMALL.BD_CODE "
            _Sql += "  AND RMALL.IP_NO           = IPADMISS.IP_NO "
            _Sql += "  AND RMALL.RMC_RELESETYPE IS NULL "
            _Sql += "  AND RMALL.RMC_OCCUPBY     = 'B' "
            _Sql += "  ) ByStanderBed, Initcap(TPAMASTER.TPA_NAME) TPA_NAME,"
            _Sql += "  (SELECT rtrim (XMLAGG(XMLELEMENT(E,INITCAP (ROOMTYPE.RTC_DESC) "
            _Sql += "    ||',')).EXTRACT('//text()'), ',' )Roomtype "
            _Sql += "  FROM ROOMTYPE, "
            _Sql += "    BED, "
            _Sql += "    RMALL "
            _Sql += "  WHERE ROOMTYPE.RT_CODE    = BED.rt_code "
            _Sql += "  AND BED.BD_CODE           = RMALL.BD_CODE "
            _Sql += "  AND RMALL.IP_NO           = IPADMISS.IP_NO "
            _Sql += "  AND RMALL.RMC_RELESETYPE IS NULL "
            _Sql += "  AND RMALL.RMC_OCCUPBY     = 'B' "
            _Sql += "  ) BystanderRoom ,"

            _Sql += "        IPADMISS.IPC_REFDOCODE,REFDOCTOR.DOC_NAME REFDOCNAME,IPADMISS.IPC_REFHOCODE,REFHOSP.RHC_DESC"

            ' Doctor, admission reason, bed and nurse station are inner joins, so an admission
            ' missing any of them is left out of the list; every other table is outer-joined.
            _Sql += " FROM    IPADMISS,patient,            "
            _Sql += "         doctor,  "
            _Sql += "         admnreason,  "
            _Sql += "         bed, nurstation,Salutation , occupation, PATINSURANCE,TPAMASTER, customer, "
            _Sql += "         insurancemaster , ROOMTYPE, speciality,"
            _Sql += "         IPCREDITLIMIT, "
            _Sql += "         PATIENTASSESSMENT,disbillmast,PATTYPE,region,ORGANISATION,  "
            _Sql += "           REFHOSP,REFDOCTOR"
            _Sql += " where   patient.pt_no =ipadmiss.pt_no and          "
            _Sql += "         ipadmiss.do_code = doctor.do_code and  "
            _Sql += "         ipadmiss.rs_code = admnreason.rs_code and  "
            _Sql += "         ipadmiss.bd_code = bed.bd_code and  "
            _Sql += "         bed.ns_code = nurstation.ns_Code   "
            _Sql += "             and patient.SA_CODE=Salutation.sa_code(+)  "
            _Sql += "             AND patient.OC_CODE = occupation.OC_CODE(+) "
            _Sql += "             AND ipadmiss.INS_SLNO = PATINSURANCE.INS_SLNO(+) "
            _Sql += "             AND patinsurance.IN_CODE = insurancemaster.IN_CODE(+) "
            _Sql += "             AND PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+)"
            _Sql += "             AND BED.RT_CODE = ROOMTYPE.RT_CODE(+) "
            _Sql += "             AND speciality.sp_code(+) = doctor.sp_code "
            _Sql += "             and IPADMISS.CU_CODE=CUSTOMER.CU_CODE(+) "
            _Sql += "             AND IPADMISS.IP_NO =IPCREDITLIMIT.IP_NO(+) "
            _Sql += "             and IPADMISS.IP_NO=PATIENTASSESSMENT.IP_NO(+) "
            _Sql += "             and IPADMISS.DMC_SLNO=DISBILLMAST.DMC_SLNO(+) "

            ' HoCode is the only bound parameter; everything appended after it, including _filter,
            ' is plain SQL text with no markers.
            _Sql += "             and IPADMISS.IPC_MHCODE = ? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            _Sql += "    AND patient.pt_code = pattype.pt_code(+)"
            _Sql += "    AND patient.rg_code =REGION.RG_CODE(+) "
            ' The (+) on pac_finalassessment keeps admissions that have no assessment, while
            ' matching only the final assessment when one exists.
            _Sql += "  AND patient.OR_CODE = ORGANISATION.OR_CODE(+) and PATIENTASSESSMENT.pac_finalassessment(+)='Y'"

            _Sql += "         AND IPADMISS.IPC_REFDOCODE=REFDOCTOR.DO_CODE(+)"
            _Sql += "         AND IPADMISS.IPC_REFHOCODE=REFHOSP.RH_CODE(+)"

            ' _filter is appended verbatim after the last condition, so it must begin with AND or
            ' OR and cannot use ? markers, since no parameter is added for it.
            If _filter.Length > 0 Then
                _Sql += _filter
            End If
            ' AdmitDate is the raw IPD_DATE, so sorting follows the real date and time rather than
            ' the formatted IPD_DATE text.
            _Sql += " ORDER BY AdmitDate,DoctorName,PatientName "


            cmd.CommandText = _Sql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
