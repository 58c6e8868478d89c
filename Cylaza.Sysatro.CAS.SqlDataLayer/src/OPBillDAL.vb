' Reads outpatient billing data from an Oracle database over OLE DB, using Oracle syntax such as
' nvl, decode and (+) outer joins. Each public function opens its own connection from
' AppSettings.GetConnectionString, builds SQL with positional "?" placeholders, and either loads a
' reader into a DataTable or returns one scalar. The functions share no state except the session
' value "HoCode", read by GetDate and FillVisitdetails, and the "Multi" app setting. On any
' exception a function logs the method name, message and request URL through SaveTextToFile and
' returns Nothing. OLE DB binds "?" by position, so every AddWithValue call must follow the order
' of its placeholder in the final SQL text.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Web
Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns the VW_OPPARAM rows for the session's hospital code: the working date plus the
    ''' OPC_BLOCKCONSOLBILLPEND flag, which is reported as 'N' when the column is null.
    ''' </summary>
    Public Function GetDate() As DataTable
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable
        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            strSQL = " select opd_wdate,nvl(OPC_BLOCKCONSOLBILLPEND,'N') OPC_BLOCKCONSOLBILLPEND " & _
                     " from VW_OPPARAM where MH_CODE=?"
            Cmd.CommandText = strSQL
            ' Concatenating "" turns a missing session value (Nothing) into an empty string, so
            ' the parameter is never Nothing.
            Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            ' DT.Load consumes the whole reader, and the Using block closes the reader before
            ' Finally disposes the connection.
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                DT.Load(dr)
            End Using
            Return DT
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell a failed query (Nothing) apart from a query that found no rows (an
            ' empty DataTable).
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are released on both
            ' the success path and the error path.
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' To fill visit details for perticular patient.
    ''' </summary>
    Public Function FillVisitdetails(ByVal ptno As String, ByVal hocode As String, Optional ByVal vscslo As String = "") As DataTable
        ' Builds one wide query over VISITKEY, patient, pattype, salutation and hospital. Several
        ' column expressions depend on three earlier lookups: the payroll flag, the "Multi"
        ' setting and the hospital's central flag. All of them run on the same command and
        ' connection.
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim DT As New DataTable
        Dim strSQL As String = ""
        ' Payroll is overwritten by the scalar below. If VW_OPPARAM has no row it becomes Nothing,
        ' which never equals "Y", so EmpName comes back as an empty column.
        Dim Payroll As String = "N"

        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            strSQL = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            Cmd.CommandText = strSQL
            Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Payroll = Cmd.ExecuteScalar
            ' The same command is reused, so the HoCode parameter is cleared here. Otherwise it
            ' would stay first in the list and shift every later positional binding by one.
            Cmd.Parameters.Clear()

            ' A missing setting counts as "N". The comparison is case-sensitive, so "n", "Y" or
            ' any other value takes the multi-hospital branches below.
            Dim MultiHos As String = ConfigurationManager.AppSettings("Multi")
            If IsNothing(MultiHos) Then
                MultiHos = "N"
            End If

            strSQL = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            Cmd.CommandText = strSQL
            ' ExecuteScalar reads only the first column of the first row. Convert.ToString turns
            ' Nothing or DBNull into an empty string, so an empty HOSPITAL table leaves sta
            ' unequal to "Y".
            Dim sta As Object = Convert.ToString(Cmd.ExecuteScalar)

            strSQL = " select   /*+ rule  IND_VISITFIND */ VISITKEY.VSC_SLNO,SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME, "
            strSQL = strSQL & " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')PTC_SEX, "
            ' Age shows only the largest non-zero unit. For example, year 0 and month 3 gives "3
            ' Months", and year 0, month 0, day 12 gives "12 Days".
            strSQL = strSQL & " decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days', "
            strSQL = strSQL & " to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age, "
            strSQL = strSQL & " VSD_BILLGENERATED,VISITKEY.INS_SLNO,VISITKEY.SC_CODE, (select INC_DESC  from PATINSURANCE,INSURANCEMASTER where "
            strSQL = strSQL & " PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and PATINSURANCE.INS_SLNO=VISITKEY.INS_SLNO) INC_DESC, "
            strSQL = strSQL & " (SELECT PTC_COPAYDED_INSSLNO FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO =VISITKEY.INS_SLNO) PTC_COPAYDED_INSSLNO, "
            strSQL = strSQL & " (select PATINSURANCE.IN_CODE  from PATINSURANCE,INSURANCEMASTER where PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE "
            strSQL = strSQL & " and PATINSURANCE.INS_SLNO=VISITKEY.INS_SLNO) INCODE, nvl(patient.PTN_YEARAGE,0) ||' Yrs, "
            strSQL = strSQL & " ' ||nvl(patient.PTN_MONTHAGE,0)||' Months,  ' ||nvl(patient.PTN_DAYAGE,0)||' Days ' ages, "

            ' AgeGender uses the same largest-unit rule in short form and appends the sex text.
            ' Day 12 with sex 'F' gives "12D/Female". When all three ages are zero the result is a
            ' single space followed by the sex text.
            strSQL = strSQL & "(DECODE ( NVL (patient.ptN_YEARAGE, 0), 0, DECODE ( NVL (patient.ptN_MONTHAGE, 0), 0, "
            strSQL = strSQL & " DECODE (NVL (patient.ptN_DAYAGE, 0), 0, ' ', TO_CHAR (patient.ptN_DAYAGE) "
            strSQL = strSQL & "|| 'D/'), TO_CHAR (patient.ptN_MONTHAGE)"
            strSQL = strSQL & "|| 'M/'), TO_CHAR (patient.ptN_YEARAGE)"
            strSQL = strSQL & "|| 'Y/')"
            strSQL = strSQL & "|| decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')) AgeGender,patient.PTC_MOBILE,patient.PTC_EMAIL,"


            ' In single-hospital mode the customer is the insurer's customer for the visit's
            ' insurance row, falling back to the patient's own CU_CODE. In multi mode, rows
            ' without TP_CODE take the insurer's customer and rows with TP_CODE take the TPA's
            ' customer. The two UNION ALL branches exclude each other for any one PATINSURANCE
            ' row.
            If MultiHos = "N" Then
                strSQL &= "Nvl((SELECT CU_CODE FROM INSURANCEMASTER,PATINSURANCE WHERE INSURANCEMASTER.IN_CODE = PATINSURANCE.IN_CODE "
                strSQL &= " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO ),Patient.Cu_Code) cu_code,"
            Else
                strSQL &= " Nvl((SELECT CU_CODE FROM INSURANCEMASTER,PATINSURANCE WHERE INSURANCEMASTER.IN_CODE = PATINSURANCE.IN_CODE "
                strSQL &= " AND PATINSURANCE.TP_CODE IS NULL AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO "
                strSQL &= " UNION ALL "
                strSQL &= " SELECT CU_CODE FROM TPAMASTER,PATINSURANCE WHERE TPAMASTER.TP_CODE = PATINSURANCE.TP_CODE "
                strSQL &= " AND PATINSURANCE.TP_CODE IS NOT NULL AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO),Patient.Cu_Code) CU_CODE,"
            End If


            ' These policy placeholders come earlier in the SQL text than the patient and hospital
            ' placeholders near the end, so their parameters are added first to keep positional
            ' binding aligned.
            If MultiHos = "N" Then
                strSQL &= "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                strSQL &= " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                strSQL &= " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                ' The MH_CODE filters, and their two parameters, apply only when the
                ' central-hospital flag is "Y". Otherwise this subquery adds no parameters.
                If Convert.ToString(sta) = "Y" Then
                    strSQL &= " AND POLICYMASTER.MH_CODE = ? "
                    Cmd.Parameters.AddWithValue("?", If(hocode, ""))
                    strSQL &= " AND PATINSURANCE.PTC_MHCODE = ? "
                    Cmd.Parameters.AddWithValue("?", If(hocode, ""))
                End If
                strSQL &= " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO )POC_NAME,"
            Else
                ' Multi mode always adds four hocode parameters. One branch matches policies by
                ' TPA code and the other, for rows without a TPA, matches by insurer code. With
                ' vscslo supplied the command ends with 4 + 2 + 1 = 7 parameters.
                strSQL &= "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                strSQL &= " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                strSQL &= " AND PATINSURANCE.TP_CODE = POLICYMASTER.TP_CODE"
                strSQL &= " AND POLICYMASTER.MH_CODE = ? "
                Cmd.Parameters.AddWithValue("?", If(hocode, ""))
                strSQL &= " AND PATINSURANCE.PTC_MHCODE = ? "
                Cmd.Parameters.AddWithValue("?", If(hocode, ""))
                strSQL &= " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO "
                strSQL &= " UNION ALL "
                strSQL &= "SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                strSQL &= " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                strSQL &= " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                strSQL &= " AND PATINSURANCE.TP_CODE IS NULL "
                strSQL &= " AND POLICYMASTER.MH_CODE = ? "
                Cmd.Parameters.AddWithValue("?", If(hocode, ""))
                strSQL &= " AND PATINSURANCE.PTC_MHCODE = ? "
                Cmd.Parameters.AddWithValue("?", If(hocode, ""))
                strSQL &= " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO "
                strSQL &= ")POC_NAME,"
            End If

            strSQL = strSQL & "(select INS_POLICYNO  from PATINSURANCE "
            strSQL = strSQL & " where PATINSURANCE.INS_SLNO= VISITKEY.INS_SLNO)INS_POLICYNO, "

            strSQL = strSQL & " (select OP_MAXCEILING from PATINSURANCE where PATINSURANCE.INS_SLNO= VISITKEY.INS_SLNO)OP_MAXCEILING,"

            ' The IND_PTO and IND_PFDATE columns come back under the aliases IND_TODATE and
            ' IND_FROMDATE.
            strSQL = strSQL & " (SELECT PATINSURANCE.IND_PTO FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO)IND_TODATE, "

            strSQL = strSQL & " (SELECT PATINSURANCE.IND_PFDATE FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO) IND_FROMDATE,"

            ' The COP dates follow PTC_COPAYDED_INSSLNO to a second PATINSURANCE row and return
            ' that row's date range. They are null when that link is empty.
            strSQL = strSQL & " (SELECT PATINSURANCE.IND_PTO FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO = "
            strSQL = strSQL & " (SELECT PTC_COPAYDED_INSSLNO FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO))IND_COPTODATE,"

            strSQL = strSQL & " (SELECT PATINSURANCE.IND_PFDATE FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO = "
            strSQL = strSQL & " (SELECT PTC_COPAYDED_INSSLNO FROM PATINSURANCE WHERE PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO))IND_COPFROMDATE, "
            ' Limit is 0 both when the insurance row has no maximum and when the visit has no
            ' insurance row.
            strSQL = strSQL & " (Select Nvl(Ind_Maxlimit,0) From Patinsurance Where Patinsurance.Ins_Slno = Visitkey.Ins_Slno) Limit, "

            ' The visit date is truncated to the day and returned in several text formats, so
            ' callers get display strings rather than a date value.
            strSQL = strSQL & " to_Char(trunc(VISITKEY.VSD_DATE),'dd/MM/yyyy') VSD_DATE,TO_CHAR(trunc(VISITKEY.VSD_DATE), 'Mon,DD,Day,YYYY')VD, "
            strSQL = strSQL & " VSC_EMPCODE,TO_CHAR(trunc(VISITKEY.VSD_DATE), 'Mon DD')dat, TO_CHAR(trunc(VISITKEY.VSD_DATE), 'Day')days, "
            strSQL = strSQL & " TO_CHAR(trunc(VISITKEY.VSD_DATE), 'YYYY')years,patient.PTC_INHOUSE PTC_INHOUSE, patient.or_code or_code, "
            strSQL = strSQL & " patient.PT_CODE PT_CODE,PATTYPE.PTC_DESC,PATIENT.PTC_PATIENTIMAGENAME PtPhoto,HOSPITAL.HOC_WEB_IMAGEPATH path, "
            strSQL = strSQL & " TO_CHAR(trunc(VISITKEY.VSD_DATE), 'DD Mon YYYY')vdate,nvl(patient.PTN_YEARAGE,0) ||' Yrs, "
            strSQL = strSQL & " ' ||nvl(patient.PTN_MONTHAGE,0)||' Months,  ' ||nvl(patient.PTN_DAYAGE,0)||' Days ' ages ,PATTYPE.PTC_OPTR, "
            strSQL = strSQL & " Nvl(Vsc_Taxreq,'Y') Taxreq,Patient.Ptc_Empid,patient.pt_no,patient.PTD_DOB, "
            strSQL = strSQL & " INITCAP (patient.ptc_loadd1)PTC_LOADD1, INITCAP (patient.ptc_loadd2)ptc_loadd2, INITCAP (patient.ptc_loadd3)ptc_loadd3, INITCAP (patient.ptc_loadd4)ptc_loadd4, "
            ' EmpName is looked up in the payroll master by trimmed alias only when the payroll
            ' flag is "Y". Otherwise an empty literal keeps the column present, so callers can
            ' always read it.
            If Payroll = "Y" Then
                strSQL = strSQL & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "
            Else
                strSQL = strSQL & "'' EmpName "
            End If
            ' The (+) markers make VISITKEY, pattype, salutation and hospital optional. A patient
            ' with no matching unbilled visit still yields one row whose visit columns are null.
            strSQL = strSQL & " ,nvL(ptc_mlc,'N')ptc_mlc  from VISITKEY,patient,pattype,salutation ,hospital where VISITKEY.pt_no(+) =patient.pt_no "
            ' Only visits not yet billed are kept, with a null VSD_BILLGENERATED counted as 'N'.
            ' Pattype and salutation join only when their status is 'Y'.
            strSQL = strSQL & " and nvl(VISITKEY.VSD_BILLGENERATED(+),'N') ='N' and ( PATTYPE.PT_CODE(+)= PATIENT.PT_CODE and PATTYPE.PTC_STATUS(+) = 'Y' ) "
            strSQL = strSQL & " and(SALUTATION.SA_CODE(+) = PATIENT.SA_CODE and  SALUTATION.SAC_STATUS(+)  ='Y' ) "
            strSQL = strSQL & " and HOSPITAL.HO_CODE(+) =vsc_mhcode   and PATIENT.pt_no=? and vsc_mhcode(+) = ? "
            ' These two parameters match the last two placeholders above, patient number then
            ' hospital code, in that order.
            Cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Cmd.Parameters.AddWithValue("?", If(hocode, ""))
            ' With the default empty vscslo, every unbilled visit of the patient is returned
            ' newest first. This filter has no (+), so with a serial supplied, rows that have no
            ' matching visit are dropped.
            If vscslo <> "" Then
                strSQL = strSQL & " AND visitkey.vsc_slno=? "
                Cmd.Parameters.AddWithValue("?", vscslo)
            End If
            strSQL = strSQL & " order by VISITKEY.VSD_DATE desc "
            Cmd.CommandText = strSQL
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                DT.Load(dr)
            End Using
            Return DT
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the customer name and code linked to the insurer of the given insurance serial,
    ''' joining PATINSURANCE to INSURANCEMASTER to CUSTOMER.
    ''' </summary>
    Public Function Gettopupcust(ByVal copayinsslno As String, ByVal hocode As String) As DataTable
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable
        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            strSQL = strSQL & "SELECT CUSTOMER.CUC_NAME, "
            strSQL = strSQL & "  CUSTOMER.CU_CODE "
            strSQL = strSQL & "FROM PATINSURANCE, "
            strSQL = strSQL & "  INSURANCEMASTER, "
            strSQL = strSQL & "  CUSTOMER "
            strSQL = strSQL & "WHERE PATINSURANCE.IN_CODE            =INSURANCEMASTER.IN_CODE "
            strSQL = strSQL & "AND PATINSURANCE.INS_SLNO =? "
            ' This is the only placeholder in the query, so adding its parameter before the rest
            ' of the WHERE clause is appended does not affect binding.
            Cmd.Parameters.AddWithValue("?", If(copayinsslno, ""))
            strSQL = strSQL & "AND CUSTOMER.CU_CODE                  =INSURANCEMASTER.CU_CODE"
            Cmd.CommandText = strSQL
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                DT.Load(dr)
            End Using
            Return DT
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every detail line of the procedure approval requests raised by the given doctors for
    ''' this patient and visit. It includes lines of any status, but only from requests that still
    ''' have at least one line pending.
    ''' </summary>
    Public Function FillApprvlpenddetails(ByVal ptno As String, ByVal docode As String, ByVal vscslno As String) As DataTable
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable

        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            strSQL = strSQL & "SELECT INS_DATE, "
            strSQL = strSQL & "  DOC_NAME , "
            strSQL = strSQL & "  PDC_DESC, "
            strSQL = strSQL & "  INS_PRIORITY , "
            strSQL = strSQL & "  PRN_QTY, "
            ' The decode has no default, so an INS_MARK other than N, R or Y, including null,
            ' gives a null appstatus.
            strSQL = strSQL & "  DECODE(INSPROCREQDETL.INS_MARK,'N','Pending','R','Rejected','Y','Accepted')appstatus "
            strSQL = strSQL & "FROM INSPROCREQmst, "
            strSQL = strSQL & "  INSPROCREQDETL, "
            strSQL = strSQL & "  PRODESCRIPTION, "
            strSQL = strSQL & "  doctor "
            strSQL = strSQL & "WHERE INSPROCREQmst.inc_slno = INSPROCREQDETL.inc_slno "
            strSQL = strSQL & "AND INSPROCREQDETL.PD_CODE   = PRODESCRIPTION.PD_CODE "
            strSQL = strSQL & "AND doctor.do_code           = INSPROCREQmst.do_code "
            ' docode is expected as a quoted list body. "D01','D02','D03" splits into three codes
            ' and builds "?,?,?". A null or empty docode gives one placeholder bound to an empty
            ' string.
            Dim docodes As String() = If(docode, "").Split(New String() {"','"}, StringSplitOptions.None)
            Dim placeholders As New List(Of String)
            For Each code As String In docodes
                placeholders.Add("?")
                ' The doctor parameters must be added before the patient and visit parameters,
                ' because the IN list comes before those placeholders in the text.
                Cmd.Parameters.AddWithValue("?", code)
            Next
            strSQL = strSQL & "AND INSPROCREQmst.DO_CODE   IN (" & String.Join(",", placeholders.ToArray()) & ") "
            strSQL = strSQL & "AND INSPROCREQDETL.inc_slno IN "
            strSQL = strSQL & "  (SELECT INSPROCREQDETL.inc_slno "
            strSQL = strSQL & "  FROM INSPROCREQDETL "
            strSQL = strSQL & "  WHERE NVL(INSPROCREQDETL.INS_MARK,'N') ='N' "
            ' The subquery refers to the outer INSPROCREQmst row, so the patient and visit filters
            ' are checked against each request's master record.
            strSQL = strSQL & "  AND INSPROCREQmst.pt_no                =? "
            Cmd.Parameters.AddWithValue("?", If(ptno, ""))
            strSQL = strSQL & "  AND INSPROCREQmst.vsc_slno             =? "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "  ) "
            strSQL = strSQL & "ORDER BY lb_code"

            Cmd.CommandText = strSQL
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                DT.Load(dr)
            End Using
            Return DT
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' TO GET the scheme desc
    ''' </summary>
    Public Function GetScheme(ByVal sccode As String) As String
        ' Returns the description of an active scheme. A missing row gives Nothing. A null
        ' description cannot be converted to String, so it goes through the Catch block and also
        ' returns Nothing.
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim Prefix As String = ""
        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            strSQL = " SELECT SCHEMEMAST.SCC_DESC " & _
                     "   FROM SCHEMEMAST " & _
                     "      WHERE ( SCHEMEMAST.SCC_STATUS = 'Y' ) " & _
                     "  and     SCHEMEMAST.SC_CODE =?  "
            Cmd.CommandText = strSQL
            Cmd.Parameters.AddWithValue("?", If(sccode, ""))
            Prefix = Cmd.ExecuteScalar
            Return Prefix
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' To get the doctors list for IP
    ''' </summary>
    Public Function GetdoctorList(ByVal vscslno As String) As DataTable
        ' Collects the doctor codes tied to one visit from seven sources joined by UNION ALL. Each
        ' branch groups by doctor, so codes are distinct within a branch, but the same code can
        ' appear again from another branch.
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable
        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            strSQL = " select visitdetl.do_code,'V' vtype from visitdetl,visitmast,visit_doctors  where  "
            ' The first branch matches on VSC_SLNOUNIQ while most others match on VSC_SLNO, yet
            ' every placeholder receives the same vscslno value.
            strSQL = strSQL & "nvl(visitdetl.vsc_cancel,'N')='N' and visitmast.vsc_slno= visitdetl.vsc_slno  and  visitmast.VSC_SLNOUNIQ =?  "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            ' 'V' rows are visit-detail doctors that are not cancelled and whose visit_doctors
            ' entry is not yet bill-settled. Every later branch is tagged 'B'.
            strSQL = strSQL & "and visit_doctors.vsc_slnouniq = visitmast.vsc_slnouniq and visitdetl.do_code = visit_doctors.do_code and nvl(vsc_billstatus,'N')='N' and visitdetl.do_code is not null "
            strSQL = strSQL & "group by visitdetl.do_code "
            strSQL = strSQL & "union all  "
            strSQL = strSQL & "select receiptdetl.do_code,'B' vtype from receiptdetl,receiptmast where receiptmast.RPC_SLNO = receiptdetl.RPC_SLNO  "
            ' Receipt detail doctors come only from uncancelled receipts with RPC_CACR 'O' and
            ' detail lines with no opc_slno. Receipts with entry type 'B' are handled by the next
            ' branch.
            strSQL = strSQL & "and nvl(receiptmast.RPC_CANCEL,'N') ='N' and receiptmast.RPC_CACR='O' and VSC_SLNO =? and RECEIPTDETL.opc_slno is null and "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "RPC_ENT <> 'B' and receiptdetl.do_code is not null group by receiptdetl.do_code "
            strSQL = strSQL & "union all "
            ' For 'B'-type receipts the doctor comes from the receipt master, and only when that
            ' receipt has at least one detail line without opc_slno.
            strSQL = strSQL & "select receiptmast.do_code,'B' vtype from receiptmast where RPC_ENT = 'B' and  receiptmast.RPC_CACR='O' "
            strSQL = strSQL & "and nvl(receiptmast.RPC_CANCEL,'N') ='N' and VSC_SLNO =?  and receiptmast.RPC_SLNO in "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "(select receiptmast.RPC_SLNO from receiptmast, RECEIPTDETL where  "
            strSQL = strSQL & " RECEIPTDETL.opc_slno is null and receiptmast.RPC_SLNO = RECEIPTDETL.RPC_SLNO and VSC_SLNO =?) and receiptmast.do_code is not null "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "group by receiptmast.do_code "
            strSQL = strSQL & "union all "
            strSQL = strSQL & "select do_code,'B' vtype from billmast,billdetl where billmast.bmc_slno = billdetl.bmc_slno and billmast.BMC_CACR='O'  "
            strSQL = strSQL & "and opc_slno is null and nvl(billmast.BMC_CANCEL,'N')='N' and VSC_SLNO =? and billmast.do_code is not null  "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "group by billmast.do_code "
            strSQL = strSQL & "union all "
            strSQL = strSQL & "select do_code,'B' vtype from pbillmast,pbilldetl where pbillmast.bmc_slno = pbilldetl.bmc_slno and pbillmast.BMC_CACR='O'  "
            strSQL = strSQL & "and opc_slno is null and nvl(pbillmast.BMC_CANCEL,'N')='N' and VSC_SLNO =? and pbillmast.do_code is not null "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "group by pbillmast.do_code "
            strSQL = strSQL & "union all "
            ' Surgery rows contribute their chief doctor code and skip rows that carry a
            ' CHIEF_OPSLNO.
            strSQL = strSQL & "select src_chdocode,'B' vtype from patsurgery where nvl(SRC_CANCEL,'N')='N'  and CHIEF_OPSLNO is null and VSC_SLNO =? and src_chdocode is not null "
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            strSQL = strSQL & "group by src_chdocode UNION ALL SELECT VISIT_DOCTORS.DO_CODE, 'B' vtype FROM VISIT_DOCTORS WHERE NVL(VSC_BILLSTATUS,'N')='N' AND VSC_SLNOUNIQ =? and visit_doctors.do_code is not null GROUP BY VISIT_DOCTORS.DO_CODE"
            ' There are eight placeholders and eight AddWithValue calls. They all bind the same
            ' value, so only the count has to match, and any new branch must add its own
            ' parameter.
            Cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            Cmd.CommandText = strSQL
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                DT.Load(dr)
            End Using
            Return DT
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a doctor's name. The inner joins to speciality and department mean that a doctor
    ''' without a matching speciality and department returns Nothing.
    ''' </summary>
    Public Function GetDocname(ByVal docode As String) As String
        Dim Configsettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim strSQL As String = ""
        Dim Docname As String = ""
        Try
            Con.ConnectionString = Configsettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            strSQL = " select DOC_NAME  from doctor , speciality , department "
            strSQL = strSQL & " where doctor.SP_CODE =speciality.SP_CODE and speciality.DP_CODE =department.dp_code and do_code =?  "

            Cmd.CommandText = strSQL
            Cmd.Parameters.AddWithValue("?", If(docode, ""))
            ' A null DOC_NAME cannot be converted to String, so the Catch block logs it and the
            ' function returns Nothing, the same as for an unknown code.
            Docname = Cmd.ExecuteScalar
            Return Docname
        Catch ex As Exception
            Configsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

End Class
