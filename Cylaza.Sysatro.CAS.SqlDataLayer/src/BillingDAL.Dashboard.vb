' Builds Oracle SQL over OleDb and returns DataTables for a billing dashboard: header details for
' a patient or an admission, a filtered list of bills, and the outstanding lines of a procedure
' request. Each method opens its own connection from AppSettings.GetConnectionString and builds
' the SQL text by concatenation. Positional "?" parameters are added in the same order as their
' placeholders appear in that text, because OleDb binds them by position and not by name. The
' reader is loaded into a DataTable, and the command and connection are disposed in Finally. On
' any exception the message is logged through SaveTextToFile and Nothing is returned, so callers
' must check for Nothing as well as for an empty table.
Imports FentaVo.Mediware.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class BillingDAL

#Region "BL DASHBOARD"

    ''' <summary>
    ''' Returns patient header columns in one of two shapes. When ipno is empty, the query reads
    ''' Patient with its visits; otherwise it reads the admission row in ipadmiss selected by ipno.
    ''' The hospital code comes from Session("HoCode") in the Patient branch and from the mhcode
    ''' argument in the admission branch, so the Patient branch needs a live HttpContext with that
    ''' session value. Passing erx as True drops Vsc_Pkcode from the Patient branch only.
    ''' </summary>
    Public Function BL_Patientinfo(ByVal ptno As String, Optional ByVal ipno As String = "", Optional ByVal erx As Boolean = False, Optional ByVal mhcode As String = "") As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim G As New AppSettings
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim fn As New ClassDbFunctions
        ' Both flags are overwritten by the ExecuteScalar calls below. If no row is found they
        ' become Nothing, and VB compares Nothing like an empty string, so a missing row acts as
        ' "N".
        Dim OpPayroll As String = "N"
        Dim mh As String = "N"
        Try
            Conn.ConnectionString = G.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' When OPC_PAYROLL is 'Y', the employee-name subquery is added to whichever branch
            ' runs. Nvl makes a NULL column read as 'N'.
            sSql = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            Cmd.CommandText = sSql
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
            OpPayroll = Cmd.ExecuteScalar

            ' When Mhc_Schemefrom_Patientpayment is 'Y', the Patient branch outer joins
            ' Patient_Paymenttype and shows the visit's scheme only inside that payment row's
            ' validity window.
            sSql = "Select Nvl(Mhc_Schemefrom_Patientpayment,'N') Mhc_Schemefrom_Patientpayment From Multihospital Where Mh_Code = ?"
            Cmd.CommandText = sSql
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
            mh = Cmd.ExecuteScalar

            ' The parameter list is cleared here, so the main query binds only the values added
            ' after this point, each placed right after the "?" it belongs to.
            Cmd.Parameters.Clear()
            If ipno = "" Then
                sSql = "Select Patient.Ptc_Ptname, "
                sSql = sSql & "'N' Ipc_Status, "
                sSql = sSql & "Patient.Pt_Code, "
                sSql = sSql & "Patient.Cu_Code, "
                sSql = sSql & "Patient.Sa_Code, "
                sSql = sSql & "Patient.Ptc_Loadd1, "
                sSql = sSql & "Patient.Ptc_Loadd2, "
                sSql = sSql & "Nvl(Patient.Ptc_Loadd3,'') Ptc_Loadd3, "
                sSql = sSql & "Nvl(Patient.Ptc_Loadd4,'') Ptc_Loadd4, "
                sSql = sSql & "Patient.Ptc_Mobile, "
                sSql = sSql & "Patient.Ptn_Yearage, "
                sSql = sSql & "Patient.Ptn_Monthage, "
                sSql = sSql & "Patient.Ptn_Dayage, "
                sSql = sSql & "Patient.Ptc_Sex, "
                sSql = sSql & "to_char(Patient.ptd_dob,'dd/MM/yyyy') ptd_dob , "
                sSql = sSql & "Patient.Ptc_Ladocode, "
                sSql = sSql & "Patient.Ptn_Deposit, "
                sSql = sSql & "Patient.Ptc_Nationality, "
                sSql = sSql & "Patient.Or_Code, "
                sSql = sSql & "Patient.Ptc_Ladocode, "
                sSql = sSql & "Patient.Ptc_Type, "
                sSql = sSql & "Nvl(Patient.Ptc_Mlc,'N') Ptc_Mlc, "
                sSql = sSql & "Patient.Ptc_Inhouse, "

                ' Consumers of an erx result must not expect a Vsc_Pkcode column.
                If erx = False Then
                    sSql = sSql & "Visitkey.Vsc_Pkcode, "
                End If

                sSql = sSql & "Visitkey.Ins_Slno, "
                sSql = sSql & "Salutation.Sac_Alias, "
                sSql = sSql & "Pattype.Ptc_Desc, "

                ' The scheme shows when the payment row has neither a Validfrom nor a Validto, or
                ' when today falls between the two. In every other case, including a window that
                ' already ended or a row with only one of the two dates, Sc_Code and Scc_Desc come
                ' back NULL.
                If mh = "Y" Then
                    sSql = sSql & "Case When (Nvl(To_Char(Patient_Paymenttype.Ptd_Validfrom,'dd/MM/yyyy'),'N') = 'N' "
                    sSql = sSql & "And Nvl(To_Char(Patient_Paymenttype.Ptd_Validto,'dd/MM/yyyy'),'N') = 'N') Then Schememast.Sc_Code Else Case When Trunc(Sysdate) Between Ptd_Validfrom "
                    sSql = sSql & "And Ptd_Validto Then Schememast.Sc_Code Else Null End End As Sc_Code, Case When (Nvl(To_Char(Patient_Paymenttype.Ptd_Validfrom,'dd/MM/yyyy'),'N') = 'N' "
                    sSql = sSql & "And Nvl(To_Char(Patient_Paymenttype.Ptd_Validto,'dd/MM/yyyy'),'N') = 'N') Then Schememast.Scc_Desc Else Case When Trunc(Sysdate) Between Ptd_Validfrom "
                    sSql = sSql & "And Ptd_Validto Then Schememast.Scc_Desc Else Null End End As Scc_Desc, "
                Else
                    sSql = sSql & "Schememast.Sc_Code,Schememast.Scc_Desc, "
                End If

                sSql = sSql & "Doctor.Doc_Name, "
                sSql = sSql & "Patient.Ptc_Ladocode Do_Code, "
                sSql = sSql & "Customer.Cuc_Name, "
                ' Oracle treats '' as NULL. These placeholders give the Patient branch the
                ' Rc_Code, Pkc_Desc and Pk_Code columns that the admission branch fills with real
                ' values.
                sSql = sSql & "'' Rc_Code, "
                sSql = sSql & "'' Pkc_Desc, "
                sSql = sSql & "'' Pk_Code, "

                ' Multidocname is the name of the patient's Ptc_Ladocode doctor, but only when
                ' that doctor is active in Doctor_Multi for the session hospital; otherwise it is
                ' NULL. This subquery is not correlated with the outer row, so it binds the
                ' hospital code and ptno itself.
                sSql = sSql & "Nvl((Select Doctor.Doc_Name From Patient,Doctor_Multi,Doctor "
                sSql = sSql & "Where Patient.Ptc_Ladocode = Doctor.Do_Code "
                sSql = sSql & "And Doctor.Do_Code = Doctor_Multi.Do_Code "
                sSql = sSql & "And Doctor_Multi.Doc_Status = 'Y' "
                sSql = sSql & "And Doctor_Multi.Mh_Code = ? "
                Cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
                sSql = sSql & "And Patient.Pt_No = ?),'') Multidocname, "
                Cmd.Parameters.AddWithValue("?", ptno & "")
                ' Multidocode follows the same rule as Multidocname but returns the doctor code.
                ' It needs its own pair of hospital and patient parameters.
                sSql = sSql & "Nvl((Select Patient.Ptc_Ladocode From Patient,Doctor_Multi,Doctor "
                sSql = sSql & "Where Patient.Ptc_Ladocode = Doctor_Multi.Do_Code "
                sSql = sSql & "And Doctor.Do_Code = Doctor_Multi.Do_Code "
                sSql = sSql & "And Doctor_Multi.Doc_Status = 'Y' "
                sSql = sSql & "And Doctor_Multi.Mh_Code = ? "
                Cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
                sSql = sSql & "And Patient.Pt_No = ?),'') Multidocode, "
                Cmd.Parameters.AddWithValue("?", ptno & "")


                ' Donor is the smallest Vsc_Donor among the visit detail rows of this patient.
                ' Those rows come from the visit whose unique serial number and date match the
                ' current Visitkey row.
                sSql = sSql & "(Select Min(Visitdetl.Vsc_Donor) From Visitdetl,Visitmast "
                sSql = sSql & "Where Visitdetl.Vsc_Slno = Visitmast.Vsc_Slno "
                sSql = sSql & "And Visitdetl.Pt_No = Patient.Pt_No "
                sSql = sSql & "And Visitmast.Vsc_Slnouniq = Visitkey.Vsc_Slno "
                sSql = sSql & "And Visitmast.Vsd_Date = Visitkey.Vsd_Date) Donor, "
                ' The outpatient shape has no credit blocks, so both flags are fixed at 'N'. The
                ' admission branch reads the real values from ipadmiss.
                sSql = sSql & "'N' Blockipcreditph, "
                sSql = sSql & "'N' Blockipcreditbl,Patient.Ptc_Email,Patient.Ptc_Empid, "
                ' An employee name is found only for an employee whose Eml_Active is not 'F' and
                ' whose status is not 'R'. A NULL status is treated as 'S' and therefore passes.
                If OpPayroll = "Y" Then
                    sSql = sSql & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid) "
                    sSql = sSql & "And (Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R')) EmpName "
                Else
                    sSql = sSql & "'' EmpName "
                End If

                sSql = sSql & "From Patient,Salutation,Pattype,Schememast,Doctor, "
                ' This inline view works out a scheme for each visit. A visit dated today keeps
                ' its own Sc_Code. An older visit uses its own code, falling back to the
                ' patient's, only when Mhc_Lastvisitscheme_Inbilling is 'Y' for the hospital;
                ' otherwise it uses the patient's scheme.
                sSql = sSql & "(Select Decode(Trunc(Visitkey.Vsd_Date),Trunc(Sysdate),Visitkey.Sc_Code, "
                sSql = sSql & "Decode(Multihospital.Mhc_Lastvisitscheme_Inbilling,'Y',Nvl(Visitkey.Sc_Code,Patient.Sc_Code),Patient.Sc_Code)) Sc_Code, "
                sSql = sSql & "Visitkey.Vsd_Date,Visitkey.Pt_No,Visitkey.Vsc_Pkcode,Visitkey.Ins_Slno,Visitkey.Vsc_Slno "
                sSql = sSql & "From Visitkey,Patient,Multihospital "
                ' This binds the Multihospital row whose flag drives the Decode above. It is the
                ' fourth "?" in this branch's text, after the two Multidoc pairs.
                sSql = sSql & "Where Visitkey.Pt_No = Patient.Pt_No And Multihospital.Mh_Code = ?) Visitkey,Customer "
                Cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
                If mh = "Y" Then
                    sSql = sSql & ",Patient_Paymenttype "
                End If
                sSql = sSql & "Where Salutation.Sa_Code(+) = Patient.Sa_Code "
                sSql = sSql & "And Pattype.Pt_Code(+) = Patient.Pt_Code "
                sSql = sSql & "And Patient.Cu_Code = Customer.Cu_Code (+) "
                sSql = sSql & "And Schememast.Sc_Code(+) = Visitkey.Sc_Code "
                If mh = "Y" Then
                    sSql = sSql & "And Patient_Paymenttype.Sc_Code (+) = Visitkey.Sc_Code "
                    sSql = sSql & "And Patient_Paymenttype.Pt_No(+) = Visitkey.Pt_No "
                End If
                sSql = sSql & "And Pattype.Ptc_Status(+) = 'Y' "
                ' The outer join keeps a patient who has no visits as one row with NULL visit and
                ' scheme columns. A patient with several visits yields one row per visit, newest
                ' first because of the ORDER BY.
                sSql = sSql & "And Visitkey.Pt_No (+) = Patient.Pt_No "
                sSql = sSql & "And Doctor.Do_Code (+) = Patient.Ptc_Ladocode "
                ' ptno is bound here as the last parameter of this branch, matching the last "?"
                ' in its text.
                sSql = sSql & "And Patient.Pt_No = ? "
                Cmd.Parameters.AddWithValue("?", ptno & "")
                sSql = sSql & "And Schememast.Scc_Status(+) = 'Y' "
                sSql = sSql & "Order By Visitkey.Vsd_Date Desc"
            Else
                ' Name, address, age, sex and date of birth come from the admission row, while the
                ' deposit, nationality, type and MLC flag come from Patient. Either way, the
                ' column list is kept close to the Patient branch.
                sSql = " SELECT       ipadmiss.ptc_ptname,NVL(ipadmiss.IPC_STATUS,'N')IPC_STATUS, "
                sSql += "       ipadmiss.pt_code, "
                sSql += "       ipadmiss.cu_code, "
                sSql += "       ipadmiss.sa_code, "
                sSql += "       ipadmiss.ptc_loadd1, "
                sSql += "       ipadmiss.ptc_loadd2, "
                sSql += "       NVL(ipadmiss.PTC_LOADD3,'')PTC_LOADD3, "
                sSql += "       NVL(ipadmiss.PTC_LOADD4,'')PTC_LOADD4, "
                sSql += "       ipadmiss.ptc_mobile, "
                sSql += "       ipadmiss.ptn_yearage, "
                sSql += "       ipadmiss.ptn_monthage, "
                sSql += "       ipadmiss.ptn_dayage, "
                sSql += "       ipadmiss.ptc_sex, "
                sSql += "       to_char(ipadmiss.PTD_DOB,'dd/MM/yyyy') ptd_dob , "
                sSql += "       patient.ptc_ladocode, "
                sSql += "       patient.ptn_deposit, "
                sSql += "       patient.ptc_nationality, "
                sSql += "       patient.or_code,PATIENT.ptc_ladocode, "
                sSql += "       patient.PTC_TYPE, "
                sSql += "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
                sSql += "       patient.ptc_inhouse,"

                sSql += "       ipadmiss.SC_CODE,packagemaster.PK_CODE, ipadmiss.ins_slno, "
                ' The current room category, IPC_CURRCCODE, is preferred, and rc_code is used when
                ' that is NULL.
                sSql += "       nvl(ipadmiss.IPC_CURRCCODE,ipadmiss.rc_code)rc_code, "
                sSql += "       ipadmiss.bd_code, "
                sSql += "       salutation.SAC_ALIAS, "
                sSql += "       pattype.PTC_DESC, "
                sSql += "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,ipadmiss.DO_CODE DO_CODE,CUSTOMER.CUC_NAME,nvl(packagemaster.pkc_desc,'')pkc_desc,nvl(packagemaster.pk_code,'')pk_code,  "
                ' In this branch MULTIDOCODE comes before MULTIDOCNAME, so its parameter pairs are
                ' added in that order. Both pairs use the mhcode argument rather than the session
                ' code.
                sSql += " NVL((SELECT ipadmiss.do_code FROM ipadmiss,DOCTOR_MULTI,DOCTOR WHERE  ipadmiss.DO_CODE= DOCTOR.DO_CODE AND DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE  "
                sSql += "   AND DOCTOR_MULTI.DOC_STATUS='Y' AND DOCTOR_MULTI.MH_CODE=? and IPADMISS.IP_NO  = ? ),'')MULTIDOCODE, "
                Cmd.Parameters.AddWithValue("?", mhcode & "")
                Cmd.Parameters.AddWithValue("?", ipno & "")
                sSql += "  NVL((SELECT DOCTOR.DOC_NAME FROM ipadmiss,DOCTOR_MULTI,DOCTOR WHERE  ipadmiss.DO_CODE= DOCTOR.DO_CODE AND DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE  "
                sSql += "   AND DOCTOR_MULTI.DOC_STATUS='Y' AND DOCTOR_MULTI.MH_CODE=? and IPADMISS.IP_NO  = ? ),'')MULTIDOCNAME,ipc_donor donor, "
                Cmd.Parameters.AddWithValue("?", mhcode & "")
                Cmd.Parameters.AddWithValue("?", ipno & "")

                ' SCHEMECODE and SCHEMEDESC are always empty here; the admission's scheme comes
                ' through SC_CODE and SCC_DESC instead. This branch never returns Vsc_Pkcode,
                ' whatever erx is.
                sSql += " '' SCHEMECODE,'' SCHEMEDESC,  "
                sSql += "           NVL(IPADMISS.IPC_BLOCKIPCREDITPH,'N') BLOCKIPCREDITPH ,NVL(IPADMISS.IPC_BLOCKIPCREDITBL,'N')BLOCKIPCREDITBL,Patient.Ptc_Email,Patient.Ptc_Empid, "
                If OpPayroll = "Y" Then
                    sSql += "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid) And (Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R')) EmpName "
                Else
                    sSql += "'' EmpName "
                End If

                sSql += "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,ipadmiss,customer,packagemaster "
                sSql += " WHERE SALUTATION.SA_CODE(+) =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE and PATIENT.CU_CODE=customer.cu_code(+) "
                sSql += "  and SCHEMEMAST.SC_CODE(+) =ipadmiss.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y' AND patient.PT_NO= ipadmiss.PT_NO"
                ' The package join only matches packages of Pkc_Type 'B'. An admission on any
                ' other package still returns a row, but with NULL pkc_desc and pk_code.
                sSql += "  AND  DOCTOR.DO_CODE (+)=ipadmiss.DO_CODE  and IPADMISS.IP_NO  = ? and ipadmiss.pk_code=packagemaster.pk_code(+) And Packagemaster.Pkc_Type(+) = 'B' "
                Cmd.Parameters.AddWithValue("?", ipno & "")
                sSql += "And Schememast.Scc_Status(+) = 'Y' "

            End If

            ' The same command object runs whichever branch was built, using the parameters
            ' collected since the Clear above.
            Cmd.CommandText = sSql
            Using OdbcDa As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(OdbcDa)
            End Using
            Conn.Close()
            Return dt
        Catch ex As Exception
            ' The log line carries the method name, the exception message and the request URL, so
            ' a web request context is needed here too.
            G.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns billing rows for the dashboard. _sFilter is appended directly after the fixed join
    ''' conditions, so it must be empty or begin with " AND". No parameters are bound, so any values
    ''' it needs must already be written into its text.
    ''' </summary>
    Public Function BL_DashBoard(ByVal _sFilter As String) As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim G As New AppSettings
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim fn As New ClassDbFunctions

        Try
            ' A trailing " AND" is removed, whatever its case. For example, " AND
            ' BILLMAST.BMC_IPOP='O' AND" becomes " AND BILLMAST.BMC_IPOP='O'". A Nothing filter
            ' throws on ToUpper, and the Catch turns that into a Nothing result.
            If Right(_sFilter.ToUpper, 4) = " AND" Then
                _sFilter = _sFilter.Substring(0, _sFilter.Length - 4)
            End If

            Conn.ConnectionString = G.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            sSql = " SELECT BILLMAST.OU_CODE, BILLMAST.BM_NO BM_NO, TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') BMD_DATE, BILLMAST.BMC_SLNO BMC_SLNO,BILLMAST.BMC_CACR BMC_CACR, "
            sSql += "  case when BILLMAST.BMC_CACR  ='O' then 'OP-Credit' "
            sSql += "   when BILLMAST.BMC_CACR ='C' then 'Cash' "
            sSql += "  when BILLMAST.BMC_CACR ='R' then 'Credit' "
            sSql += "  when BILLMAST.BMC_CACR ='M' then 'Complimentary' "
            sSql += "  when BILLMAST.BMC_CACR ='I' then 'InPatient' "
            sSql += "  end PAYMENTTYPE, "
            sSql += "BILLMAST.BMC_IPOP BMC_IPOP,BILLMAST.PT_NO PT_NO,salutation.SAC_ALIAS  SAC_ALIAS "
            sSql += ",PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO, initcap(BILLMAST.PTC_NAME) PTC_NAME,BILLMAST.CU_CODE, BILLMAST.DO_CODE,BILLMAST.BMC_PATIENT,bed.BDC_NO  BD_NO "
            ' BMN_NETAMT is returned as net plus tax plus cess, and only tax and cess are wrapped
            ' in Nvl. With net 100, tax 5 and no cess it is 105. With a NULL net it is NULL, while
            ' Total below, which also wraps net in Nvl, gives 5.
            sSql += ", BILLMAST.PTC_SEX,BILLMAST.SA_CODE,( BILLMAST.BMN_NETAMT + nvl(BILLMAST.BMN_TOTTAX,0) + Nvl(BMN_TOTCESS,0)) BMN_NETAMT, INITCAP((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME )DOC_NAME, BILLMAST.US_CODE,billmast.bmc_remarks,nvl(BILLMAST.BMD_COLLDATE,'')BMD_COLLDATE,NVL(BILLMAST.BMC_CANCEL,'N') BMC_CANCEL, "
            ' CancelStatus is 'Cancelled' only for 'C'. Every other value, including NULL, gives a
            ' single space rather than an empty string.
            sSql += "case when BILLMAST.BMC_CANCEL  ='C' then 'Cancelled' else ' ' end CancelStatus,(Nvl(BMN_TOTTAX,0) + Nvl(BMN_TOTCESS,0) + NVL(BILLMAST.BMN_NETAMT,0)) Total,users.usc_name UserName "
            sSql += "FROM BILLMAST,DOCTOR ,salutation,patient,bed,users "
            sSql += " WHERE ( DOCTOR.DO_CODE(+) = BILLMAST.DO_CODE )  and (SALUTATION.SA_CODE (+)=BILLMAST.SA_CODE ) and (PATIENT.PT_NO (+)=BILLMAST.PT_NO ) and  "
            sSql += " BILLMAST.US_CODE =users.US_CODE(+) and "
            sSql += " bed.BD_CODE(+) =BILLMAST.BD_NO "
            sSql += _sFilter
            ' Rows are ordered by bill date, newest first, and bills with the same timestamp by
            ' ascending bill number.
            sSql += " ORDER BY billmast.bmd_date desc ,billmast.bm_no asc   "

            Cmd.CommandText = sSql
            Using OdbcDa As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(OdbcDa)
            End Using
            Conn.Close()
            Return dt
        Catch ex As Exception
            G.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the still-unbilled detail lines of the procedure request slno for hospital mhcode,
    ''' shaped as billing-grid rows. Discount, deduction, co-pay and edit-state columns are preset
    ''' to zero or empty for the grid to fill in. pdCode narrows the result to one procedure, and
    ''' pcCode narrows it to one category or to all 'R' categories. sAliasbased changes only how the
    ''' alias text is formatted.
    ''' </summary>
    Public Function BL_Procedure(ByVal slno As String, ByVal mhcode As String, Optional ByVal pdCode As String = "", Optional ByVal sAliasbased As String = "", Optional ByVal pcCode As String = "") As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim G As New AppSettings
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim fn As New ClassDbFunctions
        Try
            Conn.ConnectionString = G.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            sSql = " Select Rownum Slno, V.Pd_Code  Procedurecode,  V.Pdc_Desc  Procedure,'' Labcode, '' Lab,"
            ' Units is the quantity still to bill: requested minus billed minus cancelled, with
            ' NULLs counted as 0. For example, 5 requested, 2 billed and 1 cancelled gives 2. Rows
            ' whose Units reach 0 are not filtered out here.
            sSql += "Nvl(D.Prn_Qty,0)-(Nvl(D.Prn_Billqty,0)+Nvl(Prn_Cancelqty,0)) Units, "
            ' Rate is the doctor-requested rate when one is set, and the master rate Pdn_Rate
            ' otherwise.
            sSql += "Nvl(D.Prn_Docreqrate,V.Pdn_Rate) Rate,Nvl(D.Prn_Docreqrate,0) Prn_Docreqrate, "
            sSql += "Nvl(V.Pdn_Rate,0)Pdn_Rate,'0.00' Disc,'0.00' Discamt,Nvl(G.Pc_Code,'') Categorycode, "
            sSql += "Nvl(H.Pcc_Desc,'') Category,Nvl(H.Pcc_Type,'') Pcc_Type, "
            ' With "C" the alias reads CPT(alias), and with any other value it reads (CPT)alias.
            ' When there is no CPT code it is the alias alone.
            If sAliasbased = "C" Then
                sSql += "   CASE"
                sSql += "     WHEN V.CPT_CODE IS NULL"
                sSql += "     THEN V.PDC_ALIAS"
                sSql += "     ELSE ( V.CPT_CODE || '(' || V.PDC_ALIAS || ')')"
                sSql += "  END Pdc_Alias,"
            Else
                sSql += "   CASE"
                sSql += "     WHEN V.CPT_CODE IS NULL"
                sSql += "     THEN V.PDC_ALIAS"
                sSql += "     ELSE ('('"
                sSql += "       || V.CPT_CODE"
                sSql += "       || ')'"
                sSql += "       ||V.PDC_ALIAS )"
                sSql += "   END Pdc_Alias,"
            End If
            ' Netamt multiplies the full requested Prn_Qty by the master rate, regardless of Units
            ' or any doctor-requested rate. For example, 5 requested at 200 gives 1000 even when 2
            ' units remain.
            sSql += "Nvl(V.Pdc_Dedcons,'N')Pdc_Dedcons,(To_Number(D.Prn_Qty)*To_Number(V.Pdn_Rate)) Netamt, "
            sSql += "'0.00'Ded,'0.00' Deduct,'0.00' Co,'0.00' Copayamt,'' Discauthcode,'' Discauth,'False' Insured, "
            ' Pk is 'True' when the request carries a package code.
            sSql += " Decode(Nvl(P.Pk_Code,'N'),'N','False','True') Pk,(P.Prd_Date) Prd_Date, "
            sSql += "''  Discountcategorycode,'' Discountcategory,'0' Removed,'0' Edited,'0' Saved, "
            ' Slno numbers the rows from 1 and Itemslno from 2, in the order Oracle returns them,
            ' since there is no ORDER BY.
            sSql += "(Rownum+1) Itemslno,P.Pr_Slno  Promastslno,B.Bdc_No, "
            ' The room type is looked up from the admission's bed, matched on that bed's hospital
            ' code. It is NULL when the request has no admission.
            sSql += "(Select Nvl(Rtc_Desc,'') Rtc_Desc FROM Roomtype WHERE Rt_Code IN  (SELECT Rt_Code FROM Bed WHERE Bed.Bd_Code = B.BD_CODE) AND Rtc_Mhcode = B.BDC_MHCODE) Rtc_Desc, "
            sSql += "I.Bd_Code, P.Pt_No, P.Do_Code, Dc.Doc_Name, "
            sSql += "P.Ins_Slno ,I.Ip_No ,P.Lb_Code ,P.Ou_Code ,P.Pk_Code , P.Sr_Slno,D.Pd_Code,D.Usc_Pickupusercode, "
            sSql += "To_Char(D.Usd_Pickupdate ,'dd/mm/yyyy hh:mi:ss AM') As Usd_Pickupdate, "
            sSql += "Nvl(D.Ins_Approvalcode,'')Ins_Approvalcode,'N' Collectedstatus ,Nvl(D.Pac_Reject,'N')Pac_Reject, "
            sSql += "Nvl(D.Prn_Doapprovedqty,'0')Prn_Doapprovedqty,Nvl(D.Remarks,'')Remarks, "
            sSql += "Nvl(V.Pdc_Ratedit,'N')Pdc_Ratedit,Nvl(D.Prc_Toothno,'')Prc_Toothno, "
            sSql += "Nvl(Initcap(Tx.Txc_Desc),'') Tax,Nvl(V.Pdc_Taxcode,'') Taxcode, "
            sSql += "Nvl(Tx.Txn_Salper, 0) Taxsaleper,Nvl(Pdn_Taxsplitper,0) Pdn_Taxsplitper, "
            sSql += "Nvl(V.Pdc_Allowzerorate,'N') Allowzerorate,Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate,Nvl(Tx.Txn_Cessper,0) Txn_Cessper,D.Ppc_Code, "
            sSql += "(select DOC_NAME from refdoctor where do_code=P.PRC_RFDOCODE) RefDoctor,P.PRC_RFDOCODE RefDoctorCode, "
            sSql += "(select RHC_DESC from refhosp where RH_CODE=P.PRC_RHCODE) RefHospital,P.PRC_RHCODE RefHospitalCode "

            sSql += "From Patprocdreqmst P  "
            sSql += "Join Patprocdreqdet D On D.Pr_Slno =P.Pr_Slno   "
            sSql += "Join Vw_Prodescription V On V.Pd_Code =D.Pd_Code   "
            sSql += "Left Join Tax  Tx On Tx.Tx_Code =V.Pdc_Taxcode "
            sSql += "Join Doctor Dc On Dc.Do_Code =P.Do_Code   "
            sSql += "Join Progroup G On G.Pg_Code=V.Pg_Code  "
            sSql += "Left Join Procategory H On G.Pc_Code =H.Pc_Code  "
            ' Left joins keep requests that have no admission, leaving their Ip_No and bed columns
            ' NULL. The inner joins drop lines whose procedure, doctor or group is not found.
            sSql += "Left Join Ipadmiss I On I.Ip_No =P.Ip_No   "
            sSql += "Left Join Bed B On B.Bd_Code =I.Bd_Code  "
            Cmd.Parameters.Clear()
            ' Only requests with no cancel mark are returned. The serial number is the first
            ' parameter bound.
            sSql += "Where P.Prc_Cancel Is Null And  Nvl( P.Prc_Cancel,'N')='N' And  P.Pr_Slno = ?  "
            Cmd.Parameters.AddWithValue("?", slno & "")
            ' A detail line marked in Pac_Mark with anything other than 'N' is excluded, and so
            ' are procedures that are inactive or belong to another hospital.
            sSql += "And V.Mh_Code =? And V.Pdc_Status ='Y' And Nvl(D.Pac_Mark,'N')='N' "
            Cmd.Parameters.AddWithValue("?", mhcode & "")
            ' An empty pcCode applies no category filter. "R" limits the lines to every active
            ' category of type 'R' and binds nothing. Any other value is treated as a single
            ' category code and bound as the next parameter.
            If pcCode <> "" Then
                If pcCode <> "R" Then
                    sSql += "And D.Pd_Code In (Select Pd_Code From Prodescription "
                    sSql += "Where Pg_Code In (Select Pg_Code From Progroup Where Pc_Code = ?)) "
                    Cmd.Parameters.AddWithValue("?", pcCode & "")
                Else
                    sSql += "And D.Pd_Code In (Select Pd_Code From Prodescription "
                    sSql += "Where Pg_Code In (Select Pg_Code From Progroup Where Pc_Code In (Select Pc_Code From Procategory Where Pcc_Type = 'R' And Pcc_Status = 'Y'))) "
                End If
            End If
            ' The procedure code filter is added last, so its parameter is also the last one in
            ' the list.
            If pdCode <> "" Then
                sSql += "And D.Pd_Code = ?"
                Cmd.Parameters.AddWithValue("?", pdCode & "")
            End If
            Cmd.CommandText = sSql
            Using OdbcDa As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(OdbcDa)
            End Using
            Conn.Close()
            Return dt
        Catch ex As Exception
            G.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

#End Region

End Class
