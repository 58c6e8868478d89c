' Runs read-only lookups for pharmacy billing against an Oracle database over OleDb: scheme rates
' and discounts, room-category rates, insurance co-pay terms, patient or admission details, bed
' numbers and bill collection status. Each method opens its own connection from the AppSettings
' connection string, binds positional parameters and returns either a string scalar or a loaded
' DataTable. The methods share no state, and the connection and command are disposed in Finally.
' Several methods read the session value "HoCode", and every error path reads the current request
' URL, so callers must run inside an HTTP request. A failure is logged through SaveTextToFile and
' returned as Nothing, so callers must check for Nothing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.Common
Imports System.IO
Imports System.Collections.Generic


Partial Public Class PharmacyDAL


    ''' <summary>
    ''' Gets the scheme rate from the database function GET_SCHEMERATE for a scheme, bill type, room
    ''' category, item and hospital code. It returns "" when the function yields NULL and Nothing
    ''' when any step throws.
    ''' </summary>
    Public Function GetSchemeRate(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_OleDbTransaction As OleDbTransaction
        Dim m_AppSettings As New AppSettings
        Dim sqlstr As String = ""
        Dim rate As String = ""
        rate = ""
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection
            ' Once a transaction is open on the connection, OleDb refuses to run a command that
            ' does not carry it, so the command is given the same transaction before it executes.
            m_OleDbTransaction = m_OleDbConnection.BeginTransaction
            m_OleDbCommand.Transaction = m_OleDbTransaction
            ' Selecting from DUAL always gives exactly one row, so ExecuteScalar returns the
            ' function's value, or DBNull when the function returns NULL.
            sqlstr = "SELECT GET_SCHEMERATE(?,?,?,?,?) FROM DUAL"
            m_OleDbCommand.CommandText = sqlstr
            ' OleDb binds parameters by position and ignores the "?" names, so these five calls
            ' must stay in the same order as the function's arguments. A Nothing argument is sent
            ' as "".
            m_OleDbCommand.Parameters.AddWithValue("?", If(sccode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(billtype, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(rccode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The query runs once for the DBNull test and again to read the value. A NULL result
            ' leaves rate as "". Any other value is converted implicitly to String, so a numeric
            ' 12.5 comes back as "12.5".
            If Not IsDBNull(m_OleDbCommand.ExecuteScalar) Then
                rate = m_OleDbCommand.ExecuteScalar
            End If
            Return rate
        Catch ex As Exception
            ' The log line holds the declaring type, method name, exception message and request
            ' RawUrl. If no HTTP context exists, building this line throws instead.
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks a failure, while "" marks a NULL result, so callers can tell the two
            ' apart.
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like GetSchemeRate, with the same parameter order and return rules, but calls the
    ''' database function GET_SCHEMEdiscount. Unquoted Oracle names are case-insensitive, so the
    ''' mixed case does not matter.
    ''' </summary>
    Public Function GetSchemeDiscount(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_OleDbTransaction As OleDbTransaction
        Dim m_AppSettings As New AppSettings
        Dim sqlstr As String = ""
        Dim rate As String = ""
        rate = ""
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection
            m_OleDbTransaction = m_OleDbConnection.BeginTransaction
            m_OleDbCommand.Transaction = m_OleDbTransaction
            sqlstr = "SELECT GET_SCHEMEdiscount(?,?,?,?,?) FROM DUAL"
            m_OleDbCommand.CommandText = sqlstr
            m_OleDbCommand.Parameters.AddWithValue("?", If(sccode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(billtype, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(rccode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' A NULL discount leaves the result as "". A value is read by a second execution of
            ' the same query.
            If Not IsDBNull(m_OleDbCommand.ExecuteScalar) Then
                rate = m_OleDbCommand.ExecuteScalar
            End If
            Return rate
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the amount and discount amount that PRDESCDETL stores for a room category, item and
    ''' hospital code. The table is empty when no row matches and is Nothing on error.
    ''' </summary>
    Public Function GetRateByRoomCategory(ByVal rccode As String, ByVal pdcode As String, Optional ByVal mhcode As String = "") As DataTable
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_AppSettings As New AppSettings
        Dim str As String = ""
        Dim m_reader As OleDbDataReader
        Dim dt As New DataTable
        Dim ssql As String = ""
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection

            ' NVL turns a missing amount or discount into 0, so callers can read both columns as
            ' numbers without checking for DBNull.
            str = " select nvl(pdn_amount,0) pdn_amount, nvl ( PDN_DISCAMOUNT , 0 ) PDN_DISCAMOUNT from PRDESCDETL where rc_Code =? "
            str = str & " and pd_Code =? and PDC_MHCODE =?  "
            m_OleDbCommand.CommandText = str
            m_OleDbCommand.Parameters.AddWithValue("?", If(rccode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            ' The optional mhcode defaults to "", so a call without it filters PDC_MHCODE on an
            ' empty value rather than skipping the hospital filter.
            m_OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            m_reader = m_OleDbCommand.ExecuteReader()
            Using m_reader
                dt.Load(m_reader)
            End Using
            ' The connection is closed here on success and disposed again in Finally. That is
            ' harmless, because disposing a closed connection does nothing more.
            m_OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one patient-insurance record by INS_SLNO and hospital code, with its co-pay
    ''' percentages, limits, ceilings, policy and TPA fields. It also fetches the insurer
    ''' description, customer name and customer code through correlated subqueries. The sccode
    ''' argument is not used in the query.
    ''' </summary>
    Public Function GetCoPayDetailsFromPatInsurance(ByVal insslno As String, Optional ByVal mhcode As String = "", Optional ByVal sccode As String = "") As DataTable
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_AppSettings As New AppSettings
        Dim dt As New DataTable
        Dim str As String = ""
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection
            ' tpareq is 'N' when TP_CODE is NULL or 'N' and 'Y' otherwise, so TP_CODE 'T01' gives
            ' 'Y'. The co-pay percentages default to '0' and the based-on flags to 'N'. sc_code is
            ' always empty and currfield is always 0, which gives callers fixed columns to fill
            ' in.
            str = " select decode(nvl(TP_CODE,'N'),'N','N','Y') tpareq,TP_CODE,TPA_ID, IN_CODE, INS_POLICYNO,PO_CODE,OR_CODE,IND_PFDATE,IND_PTO,  " & _
                    "IND_MAXLIMIT,OP_DEDUCTAMT, nvl(OP_COPAYMENTPER,'0')OP_COPAYMENTPER,nvl(PH_COPAYMENTPER,'0')PH_COPAYMENTPER,OP_COPAYMENT, US_CODE,INS_SLNO,EDDATE,PT_NO,POC_TYPE,''sc_code," & _
                    "VISIT_REASON,IP_COPAYMENTPER,nvl(PHIP_COPAYMENTPER,'0')PHIP_COPAYMENTPER,IND_IPMAXLIMIT,OP_CONCOPAYMENTPER,OP_COPAYFORALL,nvl(OP_COPERBASEDON,'N') OP_COPERBASEDON,OP_MAXCEILING," & _
                    "nvl(IP_COPERBASEDON,'N') IP_COPERBASEDON, IP_MAXCEILING,po_phmaxlimit,INS_phmaxlimitbased,0 currfield,ph_creditgiven,PTC_MHCODE, " & _
                    "(select INSURANCEMASTER.INC_DESC from INSURANCEMASTER where INSURANCEMASTER.in_code=PATINSURANCE.in_code AND PATINSURANCE.ins_slno=? )INC_DESC, "
            str = str & "(SELECT CUSTOMER.CUC_NAME "
            str = str & " FROM INSURANCEMASTER, CUSTOMER "
            str = str & " WHERE INSURANCEMASTER.in_code = PATINSURANCE.in_code "
            str = str & " AND INSURANCEMASTER.CU_CODE=CUSTOMER.CU_CODE " & " AND PATINSURANCE.ins_slno=? "
            str = str & " )CUC_NAME, "
            str = str & "(SELECT INSURANCEMASTER.CU_CODE "
            str = str & " FROM INSURANCEMASTER, CUSTOMER "
            str = str & " WHERE INSURANCEMASTER.in_code = PATINSURANCE.in_code "
            str = str & " AND INSURANCEMASTER.CU_CODE=CUSTOMER.CU_CODE " & " AND PATINSURANCE.ins_slno=? "
            str = str & " )CU_CODE "
            str = str & "from PATINSURANCE where "
            str = str & "PATINSURANCE.ins_slno=?  "
            str = str & "and ptc_mhcode=? "
            m_OleDbCommand.CommandText = str
            ' The SQL holds five placeholders in this order: the INC_DESC subquery, the CUC_NAME
            ' subquery, the CU_CODE subquery, the main WHERE clause, and then ptc_mhcode. That is
            ' why insslno is bound four times before mhcode.
            m_OleDbCommand.Parameters.AddWithValue("?", If(insslno, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(insslno, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(insslno, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(insslno, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using m_reader As OleDbDataReader = m_OleDbCommand.ExecuteReader()
                dt.Load(m_reader)
            End Using
            Return dt
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns demographic, scheme, doctor, customer and employee details for a patient. With no IP
    ''' number it reads from the patient's visits (one row per visit, newest first); otherwise it
    ''' reads from the open inpatient admission. Two hospital-level flags, read first for the
    ''' session's HoCode, reshape the SQL. erx drops the visit package column, and sVscslno limits
    ''' the result to one visit.
    ''' </summary>
    Public Function BL_Patientinfo(ByVal ptno As String, Optional ByVal ipno As String = "", Optional ByVal erx As Boolean = False, Optional sVscslno As String = "") As DataTable
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_AppSettings As New AppSettings
        Dim query As String = ""
        Dim dt As New DataTable
        Dim Empwise_Bill As String = "N"
        Dim bySchemefrom_Patmaster_IP As String = "N"
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection

            ' OPC_PAYROLL decides whether EmpName is looked up from the payroll employee master.
            ' If no row exists for the hospital, ExecuteScalar gives Nothing, which VB compares as
            ' "" and so never matches "Y".
            query = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            m_OleDbCommand.CommandText = query
            m_OleDbCommand.Parameters.AddWithValue("?", If(Web.HttpContext.Current.Session("HoCode"), ""))
            Empwise_Bill = m_OleDbCommand.ExecuteScalar()

            ' Mhc_Schemefrom_Patientpayment = 'Y' makes the visit query join Patient_Paymenttype
            ' and apply each scheme's validity dates.
            query = "Select Nvl(Mhc_Schemefrom_Patientpayment,'N') Mhc_Schemefrom_Patientpayment From Multihospital Where Mh_Code = ?"
            m_OleDbCommand.CommandText = query
            m_OleDbCommand.Parameters.Clear()
            m_OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            bySchemefrom_Patmaster_IP = m_OleDbCommand.ExecuteScalar()

            ' Clearing the parameters here lets each branch below bind only its own placeholders,
            ' in the order they appear in the SQL text.
            m_OleDbCommand.Parameters.Clear()
            ' An ipno of Nothing also takes this branch, because VB treats Nothing = "" as True.
            ' The value "N" is likewise treated as having no admission.
            If ipno = "" Or ipno = "N" Then
                query = "Select Patient.Ptc_Ptname, "
                query = query & "Patient.Pt_Code, "
                query = query & "Patient.Cu_Code, "
                query = query & "Patient.Sa_Code, "
                query = query & "Patient.Ptc_Loadd1, "
                query = query & "Patient.Ptc_Loadd2, "
                query = query & "Nvl(Patient.Ptc_Loadd3,'') Ptc_Loadd3, "
                query = query & "Nvl(Patient.Ptc_Loadd4,'') Ptc_Loadd4, "
                query = query & "Patient.Ptc_Mobile, "
                query = query & "Patient.Ptn_Yearage, "
                query = query & "Patient.Ptn_Monthage, "
                query = query & "Patient.Ptn_Dayage, "
                query = query & "Patient.Ptc_Sex, "
                query = query & "Patient.Ptc_Ladocode, "
                query = query & "Patient.Ptn_Deposit, "
                query = query & "Patient.Ptc_Nationality, "
                query = query & "Patient.Ptc_Inhouse, "
                query = query & "Patient.Or_Code, "
                query = query & "Patient.Ptc_Ladocode, "
                query = query & "Patient.Ptc_Type, "
                query = query & "Nvl(Patient.Ptc_Mlc,'N') Ptc_Mlc, "
                query = query & "Salutation.Sac_Alias, "
                query = query & "Pattype.Ptc_Desc, "
                query = query & "Nvl(Patient.Nc_Code,'') Nc_Code, "
                query = query & "Nvl(Nationality.Ncc_Nation,'') Ncc_Nation, "
                query = query & "Doctor.Doc_Name, "
                query = query & "Patient.Ptc_Ladocode Do_Code, "
                query = query & "Customer.Cuc_Name, "
                query = query & "'' Bd_Code, "
                query = query & "Nvl(Patient.Ptc_Civilcardno,'') Ptc_Civilcardno, "
                query = query & "Pattype.Ptc_Phtr, "
                ' The scheme is shown when the payment type has neither a start nor an end date.
                ' If dates exist, it is shown only when today falls between them. For example, a
                ' scheme valid from 01/01 to 31/03, viewed in April, returns NULL for Sc_Code and
                ' Scc_Desc.
                If bySchemefrom_Patmaster_IP = "Y" Then
                    query = query & "Case When (Nvl(To_Char(Patient_Paymenttype.Ptd_Validfrom,'dd/MM/yyyy'),'N') = 'N' "
                    query = query & "And Nvl(To_Char(Patient_Paymenttype.Ptd_Validto,'dd/MM/yyyy'),'N') = 'N') Then Schememast.Sc_Code Else Case When Trunc(Sysdate) Between Ptd_Validfrom "
                    query = query & "And Ptd_Validto Then Schememast.Sc_Code Else Null End End As Sc_Code, Case When (Nvl(To_Char(Patient_Paymenttype.Ptd_Validfrom,'dd/MM/yyyy'),'N') = 'N' "
                    query = query & "And Nvl(To_Char(Patient_Paymenttype.Ptd_Validto,'dd/MM/yyyy'),'N') = 'N') Then Schememast.Scc_Desc Else Case When Trunc(Sysdate) Between Ptd_Validfrom "
                    query = query & "And Ptd_Validto Then Schememast.Scc_Desc Else Null End End As Scc_Desc, "
                Else
                    query = query & "Schememast.Sc_Code,Schememast.Scc_Desc, "
                End If
                ' For an e-prescription call (erx True) the Vsc_Pkcode column is left out, so
                ' callers must not expect it in that case.
                If erx = False Then query = query & "Visitkey.Vsc_Pkcode, "
                query = query & "Visitkey.Ins_Slno,Patient.Ptc_Empid, "
                ' EmpName joins the employee alias and name. The match is on the trimmed employee
                ' id, and employees with Eml_Active 'F' or a resignation status 'R' are excluded.
                ' When payroll billing is off, the column is an empty constant so the result shape
                ' stays the same.
                If Empwise_Bill = "Y" Then
                    query = query & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid) "
                    query = query & "And (Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R')) EmpName "
                Else
                    query = query & "'' EmpName "
                End If
                query = query & "From Patient,Salutation,Pattype,Schememast,Doctor, "
                ' The scheme for each visit is chosen as follows. A visit dated today uses its own
                ' scheme. An older visit uses the visit scheme, falling back to the patient
                ' scheme, when Mhc_Lastvisitscheme_Inbilling is 'Y', and uses the patient scheme
                ' otherwise.
                query = query & "(Select Decode(Trunc(Visitkey.Vsd_Date),Trunc(Sysdate),Visitkey.Sc_Code, "
                query = query & "Decode(Multihospital.Mhc_Lastvisitscheme_Inbilling,'Y',Nvl(Visitkey.Sc_Code,Patient.Sc_Code),Patient.Sc_Code)) Sc_Code, "
                query = query & "Visitkey.Vsd_Date,Visitkey.Pt_No,Visitkey.Vsc_Pkcode,Visitkey.Ins_Slno "
                query = query & "From Visitkey,Patient,Multihospital "
                query = query & "Where Visitkey.Pt_No = Patient.Pt_No And Multihospital.Mh_Code = ? "
                ' This HoCode placeholder comes first in the SQL text, so it is bound before the
                ' optional visit serial and before the patient number.
                m_OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                ' Limiting to one Vsc_Slno happens inside the derived Visitkey table, so the outer
                ' query then returns at most that visit's row.
                If sVscslno <> "" Then
                    query = query & "And Visitkey.Vsc_Slno = ? "
                    m_OleDbCommand.Parameters.AddWithValue("?", sVscslno)
                End If
                query = query & ") Visitkey, "
                query = query & "Customer,Nationality "
                If bySchemefrom_Patmaster_IP = "Y" Then
                    query = query & ",Patient_Paymenttype "
                End If
                query = query & "Where Salutation.Sa_Code (+) = Patient.Sa_Code "
                query = query & "And Pattype.Pt_Code (+) = Patient.Pt_Code "
                query = query & "And Patient.Cu_Code = Customer.Cu_Code (+) "
                If bySchemefrom_Patmaster_IP = "Y" Then
                    query = query & "And Patient_Paymenttype.Sc_Code (+) = Visitkey.Sc_Code "
                    query = query & "And Patient_Paymenttype.Pt_No(+) = Visitkey.Pt_No "
                End If
                query = query & "And Schememast.Sc_Code (+) = Visitkey.Sc_Code "
                query = query & "And Pattype.Ptc_Status (+) = 'Y' "
                ' With this outer join, a patient who has no visits still returns one row, with
                ' NULL visit, scheme and insurance columns.
                query = query & "And Visitkey.Pt_No (+) = Patient.Pt_No "
                query = query & "And Patient.Nc_Code = Nationality.Nc_Code (+) "
                query = query & "And Doctor.Do_Code (+) = Patient.Ptc_Ladocode "
                query = query & "And Schememast.Scc_Status(+) = 'Y' and DOCTOR.DOC_STATUS(+) = 'Y' "
                query = query & "And Patient.Pt_No = ? "
                m_OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                ' Newest visit first, so callers that read row 0 get the latest visit.
                query = query & "Order By Visitkey.Vsd_Date Desc"
            Else
                ' The inpatient branch joins the patient to IPADMISS with an inner join. If no
                ' open admission exists for the IP number, the result is empty.
                query = " SELECT       patient.ptc_ptname, "
                query = query & "       patient.pt_code, "
                query = query & "       patient.cu_code, "
                query = query & "       patient.sa_code, "
                query = query & "       patient.ptc_loadd1, "
                query = query & "       patient.ptc_loadd2, "
                query = query & "       NVL(patient.ptc_loadd3,'')ptc_loadd3,"
                query = query & "       NVL(patient.ptc_loadd4,'')ptc_loadd4,"
                query = query & "       patient.ptc_mobile, "
                query = query & "       patient.ptn_yearage, "
                query = query & "       patient.ptn_monthage, "
                query = query & "       patient.ptn_dayage, "
                query = query & "       patient.ptc_sex, "
                query = query & "       patient.ptc_ladocode, "
                query = query & "       patient.ptn_deposit, "
                query = query & "       patient.ptc_nationality, "
                query = query & "       patient.ptc_inhouse,"
                query = query & "       patient.or_code,PATIENT.ptc_ladocode, "
                query = query & "       patient.PTC_TYPE, "
                query = query & "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
                query = query & "       ipadmiss.SC_CODE,ipadmiss.PK_CODE, ipadmiss.ins_slno, "
                ' The current room category, when it is set, takes precedence over the admission
                ' room category.
                query = query & "       nvl(ipadmiss.IPC_CURRCCODE,ipadmiss.rc_code)rc_code,  "
                query = query & "      ipadmiss.bd_code, "
                query = query & "       salutation.SAC_ALIAS, "
                query = query & "       pattype.PTC_DESC,NVL(patient.NC_CODE,'')NC_CODE,NVL(nationality.NCC_NATION,'')NCC_NATION, "
                query = query & "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,ipadmiss.DO_CODE DO_CODE,CUSTOMER.CUC_NAME,nvl(patient.ptc_civilcardno,'')ptc_civilcardno,Pattype.Ptc_Phtr ,"
                query = query & "           NVL(IPADMISS.IPC_BLOCKIPCREDITPH,'N') BLOCKIPCREDITPH ,NVL(IPADMISS.IPC_BLOCKIPCREDITBL,'N')BLOCKIPCREDITBL ,Patient.Ptc_Empid, "
                If Empwise_Bill = "Y" Then
                    query = query & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid) "
                    query = query & "And (Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R')) EmpName "
                Else
                    query = query & "'' EmpName "
                End If
                query = query & "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,ipadmiss,customer,nationality "
                query = query & " WHERE SALUTATION.SA_CODE(+) =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE and PATIENT.CU_CODE=customer.cu_code(+) "
                query = query & "  and SCHEMEMAST.SC_CODE(+) =ipadmiss.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y' AND patient.PT_NO= ipadmiss.PT_NO"
                ' Only admissions with no DMC_SLNO and no IPC_STATUS are matched. The two
                ' block-credit flags selected above default to 'N' when NULL.
                query = query & "  AND  DOCTOR.DO_CODE (+)=ipadmiss.DO_CODE  and  ipadmiss.dmc_slno is null "
                query = query & "  and patient.NC_CODE =nationality.NC_CODE(+)  and Schememast.Scc_Status(+) = 'Y' and DOCTOR.DOC_STATUS(+) = 'Y' "
                query = query & " and ipadmiss.IPC_STATUS is null and IPADMISS.IP_NO  = ?  "
                m_OleDbCommand.Parameters.AddWithValue("?", ipno)
            End If
            ' CommandText is assigned only after the branch has finished building the SQL, so the
            ' parameters bound above line up with the final text.
            m_OleDbCommand.CommandText = query
            Using reader As OleDbDataReader = m_OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using
            m_OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns BDC_NO for a bed code from the BED table.
    ''' </summary>
    Public Function GetBedNo(ByVal bdcode As String) As String
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_OleDbTransaction As OleDbTransaction
        Dim m_AppSettings As New AppSettings
        Dim sqlstr As String = ""
        Dim bdno As String = ""
        bdno = ""
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection
            m_OleDbTransaction = m_OleDbConnection.BeginTransaction
            m_OleDbCommand.Transaction = m_OleDbTransaction
            sqlstr = "SELECT BDC_NO FROM BED WHERE BD_CODE=?  "
            m_OleDbCommand.CommandText = sqlstr
            m_OleDbCommand.Parameters.AddWithValue("?", If(bdcode, ""))
            ' When no bed matches, ExecuteScalar returns Nothing, which passes the DBNull test, so
            ' the method returns Nothing, just as it does on error. A NULL BDC_NO returns "".
            If Not IsDBNull(m_OleDbCommand.ExecuteScalar) Then
                bdno = m_OleDbCommand.ExecuteScalar
            End If
            Return bdno
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the cancel flag, outstanding collection and net amount of one or more pharmacy
    ''' bills, filtered by hospital and outlet code. The result is Nothing on error.
    ''' </summary>
    Public Function GetCashCollectedStatusForRefund(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim m_OleDbConnection As New OleDbConnection
        Dim m_OleDbCommand As New OleDbCommand
        Dim m_AppSettings As New AppSettings
        Dim str As String = ""
        Dim m_reader As OleDbDataReader
        Dim dt As New DataTable
        Try
            m_OleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OleDbConnection.Open()
            m_OleDbCommand.Connection = m_OleDbConnection

            Dim slnoMarks As New List(Of String)
            ' bmcslno is a comma-separated list whose items may be quoted. Each item is trimmed,
            ' loses its surrounding single quotes and has doubled quotes undone, and each
            ' non-empty item becomes its own parameter. For example, "'A1', 'B''2',,C3" gives A1,
            ' B'2 and C3, which produces "in (?,?,?)".
            For Each slnoPart As String In If(bmcslno, "").Split(","c)
                Dim slnoItem As String = slnoPart.Trim()
                If slnoItem.Length >= 2 AndAlso slnoItem.StartsWith("'") AndAlso slnoItem.EndsWith("'") Then
                    slnoItem = slnoItem.Substring(1, slnoItem.Length - 2).Replace("''", "'")
                End If
                If slnoItem <> "" Then
                    slnoMarks.Add("?")
                    m_OleDbCommand.Parameters.AddWithValue("?", slnoItem)
                End If
            Next

            ' If no item survives parsing, the IN list is empty, the statement fails to run and
            ' the catch returns Nothing.
            str = " SELECT nvl(BMC_CANCEL,'N')BMC_CANCEL , BMN_OUTCOLL ,BMN_NETAMT FROM pbillmast WHERE BMC_SLNO in (" & String.Join(",", slnoMarks.ToArray()) & ") " & _
                " and  MH_CODE = ? and  OU_CODE = ?  "

            m_OleDbCommand.CommandText = str
            ' The hospital and outlet codes are bound after all the list items, because their
            ' placeholders come after the IN list in the SQL.
            m_OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            m_OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))
            m_reader = m_OleDbCommand.ExecuteReader()
            Using m_reader
                dt.Load(m_reader)
            End Using
            m_OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_OleDbCommand.Dispose()
            m_OleDbConnection.Dispose()
        End Try
    End Function

End Class
