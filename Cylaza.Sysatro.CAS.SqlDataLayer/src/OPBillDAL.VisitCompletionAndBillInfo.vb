' Data access for outpatient billing against an Oracle database over OleDb: it reads outlet and
' counter settings, visit-completion status, bill lists and single-bill detail, and it writes
' visit-completion state and a row in an edit-block log. Each method builds its own connection
' from AppSettings.GetConnectionString, binds positional "?" parameters, loads the result into a
' DataTable or executes a command, and disposes the command and connection in Finally. The methods
' share no state and need no call order between them. Any failure is logged through
' AppSettings.SaveTextToFile and reported as Nothing or False instead of an exception.
' LoadOPBillInfo and InsertBlockForEditing read the ASP.NET session directly, so they must run
' inside a web request that has one.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class OPBillDAL
    ''' <summary>
    ''' Returns the bill outlet, bill counter, outlet-unit code and separate-cash-collection flag
    ''' from the VW_OPPARAM settings view for one hospital code.
    ''' </summary>
    Public Function GetLabOutlet(ByVal mhcode As String) As DataTable
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtOPBill As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn

            ' nvl turns a null separate-cash-collection setting into 'N', so callers always see a
            ' Y/N style value in that column.
            strSql = "select opc_billoutlet , OPC_BILLCOUNTER,OPC_OUCODE,nvl(OPC_SEP_CASHCOLLECTION,'N')OPC_SEP_CASHCOLLECTION from VW_OPPARAM where mh_code =?"
            ' OleDb binds "?" placeholders by position, not by name, so parameters must be added
            ' in the order the placeholders appear; a Nothing argument is bound as an empty string
            ' instead of failing.
            m_cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            m_cmd.CommandText = strSql
            Using dr As OleDbDataReader = m_cmd.ExecuteReader()
                ' Load reads every row into the table before the reader is closed, so the returned
                ' table stays usable after the connection is disposed in Finally.
                dtOPBill.Load(dr)
            End Using
            Return dtOPBill
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here means the query failed, while an empty table means no row matched;
            ' callers need to tell these two cases apart.
            Return Nothing
        Finally
            ' Finally runs after the Return value in Try has been computed, so the connection is
            ' released on both the success path and the failure path.
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the pharmacy bill-add, outlet, counter and medical-code flags for one counter code,
    ''' with each null flag read as 'N'.
    ''' </summary>
    Public Function GetPharmacyOutlet(ByVal countercode As String) As DataTable
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtOPBill As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn

            strSql = "select Nvl(OPC_PHBILLADD,'N') OPC_PHBILLADD , NVL(OPC_PHOUTLET,'N') OPC_PHOUTLET , Nvl(OPC_PHCOUNTER,'N') OPC_PHCOUNTER,Nvl(Opc_Medccode,'N') Opc_Medccode from opcounter,Vw_Opparam"
            ' The counter row is joined to the settings view through its hospital code, so a
            ' counter whose hospital has no settings row returns no rows.
            strSql += " where Opcounter.Opc_Mhcode = Vw_Opparam.Mh_Code And cn_code =? "
            m_cmd.Parameters.AddWithValue("?", If(countercode, ""))

            m_cmd.CommandText = strSql
            Using dr As OleDbDataReader = m_cmd.ExecuteReader()
                dtOPBill.Load(dr)
            End Using
            Return dtOPBill
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the completion flag, bill status, machine, OS user, closing user and web session of
    ''' one doctor's visit, keyed by doctor code and the visit's unique serial number.
    ''' </summary>
    Public Function GetVisitCompletion(ByVal docode As String, ByVal vscsluniqno As String) As DataTable
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtOPBill As New DataTable
        Dim strSql As String = ""

        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn
            strSql = "  select nvl ( OPC_VISITCOMPLETION , 'N' )OPC_VISITCOMPLETION , nvl ( VSC_BILLSTATUS , 'N' ) VSC_BILLSTATUS, OPC_MACHINE , CLOSED_US_CODE , CLOSED_DATE , "
            strSql += "   OPC_OSUSER , nvl ( VSC_INSPENDAPPROVAL , 'N' ) ,USERS.USC_NAME,Vsc_Websessionid  from VISIT_DOCTORS,users  "
            ' The (+) makes USERS the outer side, so a visit that no user has closed still returns
            ' one row, with USC_NAME null.
            strSql = strSql & "   where USERS.US_CODE (+)=VISIT_DOCTORS.CLOSED_US_CODE  and  VISIT_DOCTORS.do_code =? and VISIT_DOCTORS.VSC_SLNOUNIQ =?   "
            m_cmd.Parameters.AddWithValue("?", If(docode, ""))
            m_cmd.Parameters.AddWithValue("?", If(vscsluniqno, ""))
            m_cmd.CommandText = strSql
            Using dr As OleDbDataReader = m_cmd.ExecuteReader()
                dtOPBill.Load(dr)
            End Using
            Return dtOPBill
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes the completion flag, the machine and OS user, the closing user, the database session
    ''' id/serial and the web session for each visit in the list, all inside one transaction. The
    ''' method returns True only if every update ran.
    ''' </summary>
    Public Function UpdateVisitCompletion(ByVal VisitList As List(Of OPBillDto), Optional ByVal mode As String = "") As Boolean
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim trans As OleDbTransaction
        Dim i As Integer = 0
        Dim strSql As String = ""
        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn

            ' All updates share this transaction, so a failure on any item rolls back the items
            ' already updated.
            trans = conn.BeginTransaction()
            m_cmd.Transaction = trans

            For Each item As OPBillDto In VisitList
                With item
                    ' The same command object is reused for each item, so the previous item's
                    ' parameters must be cleared before the new ones are added.
                    m_cmd.Parameters.Clear()
                    strSql = " update VISIT_DOCTORS set opc_visitcompletion =? , OPC_MACHINE =? , OPC_OSUSER =? , CLOSED_US_CODE =? ,  "
                    m_cmd.Parameters.AddWithValue("?", If(.opc_visitcompletion, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.OPC_MACHINE, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.OPC_OSUSER, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.CLOSED_US_CODE, ""))
                    ' The parameters are added in the same order as the placeholders: five set
                    ' values (sid, serial, web session after the four above), then DO_CODE and
                    ' VSC_SLNOUNIQ for the WHERE clause.
                    strSql = strSql & "opn_orasid =? , opn_oraSERIAL =? , ops_processdt =sysdate,Vsc_Websessionid = ? where DO_CODE =? and VSC_SLNOUNIQ =?  "
                    m_cmd.Parameters.AddWithValue("?", If(.opn_orasid, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.opn_oraSERIAL, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.Vsc_Websessionid, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.DO_CODE, ""))
                    m_cmd.Parameters.AddWithValue("?", If(.VSC_SLNOUNIQ, ""))
                    ' In mode "C" the update only touches a row that is still held by the caller's
                    ' machine and web session, as given by Cur_Machine and Cur_Websessionid; their
                    ' two parameters come last, to match the placeholders appended at the end of
                    ' the SQL.
                    If mode = "C" Then
                        strSql = strSql & " and OPC_MACHINE =? And Vsc_Websessionid = ? "
                        m_cmd.Parameters.AddWithValue("?", If(.Cur_Machine, ""))
                        m_cmd.Parameters.AddWithValue("?", If(.Cur_Websessionid, ""))
                    End If

                    m_cmd.CommandText = strSql
                    ' The count of affected rows is not checked, so a mode "C" update that matches
                    ' no row still counts as success.
                    m_cmd.ExecuteNonQuery()
                End With
            Next
            ' An empty list runs no updates, commits an empty transaction and returns True.
            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' trans is Nothing if opening the connection failed before BeginTransaction, so there
            ' is nothing to roll back in that case.
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists bills with their patient, address, user, salutation and doctor details, narrowed by a
    ''' caller-supplied SQL condition.
    ''' </summary>
    Public Function GetOPBill(ByVal Filter As String) As DataTable
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtOPBill As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn

            strSql = " SELECT OPBILLMAST.OP_NO, OPBILLMAST.OPD_DATE, OPBILLMAST.OPC_SLNO,   OPBILLMAST.OPC_CACR, OPBILLMAST.PT_NO,   OPBILLMAST.DO_CODE,  "
            ' The reported net amount includes tax, with a null tax read as zero: a net amount of
            ' 500 with a tax of 25 gives 525, and with a null tax it gives 500.
            strSql += " OPBILLMAST.OPN_NETAMT + nvl(OPBILLMAST.OPN_TOTTAX,0) OPN_NETAMT,NVL(OPBILLMAST.OPN_CANCEL,'N')OPN_CANCEL, BILLSL.BLC_ALIAS, PATIENT.PTC_PTNAME,  PATIENT.PTC_LOADD1,   PATIENT.PTC_LOADD2,   "
            strSql += " PATIENT.PTC_LOADD3, PATIENT.PTC_LOADD4,   PATIENT.PTC_LOPIN,   PATIENT.PTC_LOPHONE, PATIENT.sa_code sa_code, initcap(users.usc_name)usc_name , "
            strSql += " PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO,salutation.SAC_ALIAS  SAC_ALIAS,opbillmast.OP_VISTNO ,Nvl(Opc_Copayded_Split,'N') Split ,"
            strSql += " OPBILLMAST.RPN_PTPAYABLE PTPAYABLE, OPBILLMAST.OPN_CREDIT,OPBILLMAST.OPN_CRRECVD,Initcap(Doc_Name) Doc_Name "
            strSql += " FROM PATIENT, OPBILLMAST, BILLSL,users,salutation,Doctor WHERE ( BILLSL.BL_CODE = OPBILLMAST.BL_CODE ) AND (OPBILLMAST.PT_NO = PATIENT.PT_NO) and  "
            ' BILLSL, users and Doctor are inner joins, so a bill that has no match in any of them
            ' is left out; only the salutation is outer-joined.
            strSql += " (opbillmast.us_code=users.us_code)  and (SALUTATION.SA_CODE (+)=PATIENT.SA_CODE ) and (Doctor.Do_Code = Opbillmast.Do_Code) And "
            ' Filter is appended raw after a trailing "And", so it must be a non-empty SQL
            ' condition. An empty Filter leaves the query invalid, and the method returns Nothing.
            ' Results come newest date first, then highest bill number first.
            strSql = strSql & Filter & " order by  OPBILLMAST.OPD_DATE desc,OPBILLMAST.OP_NO desc"
            m_cmd.CommandText = strSql
            Using dr As OleDbDataReader = m_cmd.ExecuteReader()
                dtOPBill.Load(dr)
            End Using
            Return dtOPBill
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds one detail row for a bill and its visit: patient demographics, age text, insurance,
    ''' policy, patient type, display dates and, when payroll is on, the employee name. The query
    ''' text and its parameter list depend on two settings that are read first.
    ''' </summary>
    Public Function LoadOPBillInfo(ByVal vscslno As String, ByVal opno As String, Optional ByVal finyr As String = "") As DataTable
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtOPBill As New DataTable
        Dim strSql As String = ""
        Dim Oppayroll As String = "N"
        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn
            ' The "Multi" app setting chooses how the policy name is looked up below; if it is
            ' missing, it is read as "N".
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If

            ' Reads the payroll flag for the session's hospital code; nvl makes the value 'N'
            ' rather than null when the setting is unset.
            strSql = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            m_cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            m_cmd.CommandText = strSql
            Oppayroll = CStr(m_cmd.ExecuteScalar())
            ' Clearing is required because the next queries bind their own parameters by position,
            ' and the HoCode value left from the payroll query would shift them.
            m_cmd.Parameters.Clear()
            strSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            m_cmd.CommandText = strSql
            ' ExecuteScalar takes the first column of the first row; Convert.ToString turns a
            ' missing row or a null into an empty string, which is then not "Y".
            Dim master As Object = Convert.ToString(m_cmd.ExecuteScalar())

            ' Sex codes M, F, T and O map to words; any other value, null included, falls through
            ' to 'Other'.
            strSql = "    SELECT ""VISITKEY"".""VSC_SLNO"", ""VISITKEY"".""VSD_DATE"",TO_CHAR(trunc(VISITKEY.VSD_DATE), 'dd/MM/yyyy')Vsdate,""VISITKEY"".""PT_NO"",SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_PTNAME, decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')PTC_SEX,    "
            ' Each missing age part is read as 0: a year age of 34, a null month age and a day age
            ' of 5 give "34 Yrs,  0 Months,  5 Days ".
            strSql += "         nvl(patient.PTN_YEARAGE,0) ||' Yrs,  ' ||nvl(patient.PTN_MONTHAGE,0)||' Months,  ' ||nvl(patient.PTN_DAYAGE,0)||' Days ' ages,opbillmast.op_no, "
            ' Each insurance column is a separate scalar subquery tied to the visit's INS_SLNO, so
            ' a visit without insurance still returns its row, with these columns null.
            strSql += "         VISITKEY.INS_SLNO, VISITKEY.SC_CODE, (select INC_DESC from PATINSURANCE,INSURANCEMASTER "
            strSql += "            where PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and PATINSURANCE.INS_SLNO=VISITKEY.INS_SLNO) INC_DESC,  (select PATINSURANCE.IN_CODE  from PATINSURANCE,INSURANCEMASTER where PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and PATINSURANCE.INS_SLNO=VISITKEY.INS_SLNO) INCODE, (select CU_CODE   "
            strSql += "            from PATINSURANCE,INSURANCEMASTER where PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and PATINSURANCE.INS_SLNO= "
            strSql += "            VISITKEY.INS_SLNO) cu_code,"
            ' Changed for Age & Gender in Summary Details Mail Template
            strSql += "(DECODE ( NVL (patient.ptN_YEARAGE, 0), 0, DECODE ( NVL (patient.ptN_MONTHAGE, 0), 0, DECODE (NVL (patient.ptN_DAYAGE, 0), 0, ' ', TO_CHAR (patient.ptN_DAYAGE) "
            strSql += "|| 'D/'), TO_CHAR (patient.ptN_MONTHAGE)"
            strSql += "|| 'M/'), TO_CHAR (patient.ptN_YEARAGE)"
            strSql += "|| 'Y/')"
            strSql += "|| DECODE (patient.ptc_sex, 'M', 'M', 'F','F','T','T','O')) AgeGender,patient.PTC_MOBILE,patient.PTC_EMAIL,"
            ' VB names are not case-sensitive, so Strsql is the same variable as strSql. Because
            ' these placeholders come before the visit and bill placeholders in the SQL text,
            ' their parameters must also be added before those two.
            If Multi = "N" Then
                Strsql += "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                Strsql += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                Strsql += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                ' HoCode restricts both the policy and the patient's insurance to the session
                ' hospital only when the HOSPITAL row marks a central hospital ("Y"); otherwise
                ' this branch binds no parameters.
                If master = "Y" Then
                    Strsql += " AND POLICYMASTER.MH_CODE = ? "
                    m_cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                    Strsql += " AND PATINSURANCE.PTC_MHCODE = ? "
                    m_cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                End If
                Strsql += " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO )POC_NAME,"
            Else
                ' With Multi set, the policy is matched through TP_CODE, or through IN_CODE when
                ' the patient's TP_CODE is null. Each half filters by the session hospital twice,
                ' which adds four HoCode parameters.
                Strsql += "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                Strsql += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                Strsql += " AND PATINSURANCE.TP_CODE = POLICYMASTER.TP_CODE"
                Strsql += " AND POLICYMASTER.MH_CODE = ? "
                m_cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                Strsql += " AND PATINSURANCE.PTC_MHCODE = ? "
                m_cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                Strsql += " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO "
                Strsql += " UNION ALL "
                Strsql += "SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                Strsql += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                Strsql += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                Strsql += " AND PATINSURANCE.TP_CODE IS NULL "
                Strsql += " AND POLICYMASTER.MH_CODE = ? "
                m_cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                Strsql += " AND PATINSURANCE.PTC_MHCODE = ? "
                m_cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                Strsql += " AND PATINSURANCE.INS_SLNO = VISITKEY.INS_SLNO "
                Strsql += ")POC_NAME,"
            End If
            strSql += " (select INS_POLICYNO  from PATINSURANCE "
            strSql += "            where PATINSURANCE.INS_SLNO= VISITKEY.INS_SLNO)INS_POLICYNO,  (select OP_MAXCEILING  from PATINSURANCE where PATINSURANCE.INS_SLNO= VISITKEY.INS_SLNO) OP_MAXCEILING, VSC_EMPCODE,PATIENT.PTC_INHOUSE PTC_INHOUSE, patient.or_code or_code, "
            strSql += "            opbillmast.OPC_PTCODE,patient.ptc_mlc,patient.PTC_INHOUSE ,TO_CHAR(VISITKEY.VSD_DATE, 'DD Mon YYYY')VD,PATTYPE.PTC_DESC, "
            strSql += "            PATIENT.PTC_PATIENTIMAGENAME PtPhoto,HOSPITAL.HOC_WEB_IMAGEPATH path,TO_CHAR(trunc(VISITKEY.VSD_DATE), 'Mon DD')dat, TO_CHAR(trunc(VISITKEY.VSD_DATE), 'Day')days, TO_CHAR(trunc(VISITKEY.VSD_DATE), 'YYYY')years ,OPBILLMAST.OPN_CANCEL,OPBILLMAST.OPC_FINYEAR,OPBILLMAST.OPC_EMPCODE, "
            ' When payroll is on, the employee name is looked up by comparing the trimmed employee
            ' alias with the bill's trimmed employee code; otherwise an empty literal keeps the
            ' Name column present.
            If Oppayroll = "Y" Then
                strSql += "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Opbillmast.Opc_Empcode)) Name "
            Else
                strSql += "'' Name "
            End If

            strSql += "            FROM ""VISITKEY"", ""PATIENT""  ,opbillmast ,pattype,hospital, multihospital,SALUTATION  "
            strSql += "            WHERE ( ""VISITKEY"".""PT_NO"" = ""PATIENT"".""PT_NO"" ) and   PATIENT.PT_CODE =PATTYPE.PT_CODE and  MULTIHOSPITAL.MH_CODE =vsc_mhcode "
            ' Both salutation conditions are outer-joined, so an inactive or missing salutation
            ' leaves SAC_ALIAS null instead of dropping the patient's row.
            strSql = strSql & "          and VISITKEY.VSC_SLNO = ? and opbillmast.op_no=? and VISITKEY.VSC_SLNO = opbillmast.OP_VISTNO and SALUTATION.SA_CODE(+) = PATIENT.SA_CODE and  SALUTATION.SAC_STATUS(+)  ='Y' "
            ' The total parameter count depends on the branch taken: Multi "N" with a non-central
            ' hospital gives 2, Multi "N" with a central hospital gives 4, and any other Multi
            ' value gives 6. The visit and bill numbers are always the last two.
            m_cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            m_cmd.Parameters.AddWithValue("?", If(opno, ""))
            ' The bill must belong to the same visit and the same hospital as the visit, so a
            ' visit number and bill number that do not belong together return an empty table.
            strSql += "          and Opbillmast.Mh_Code = vsc_mhcode"
            m_cmd.CommandText = strSql
            Using dr As OleDbDataReader = m_cmd.ExecuteReader()
                dtOPBill.Load(dr)
            End Using
            Return dtOPBill
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the doctor codes recorded against either a cash bill serial or a credit bill serial.
    ''' </summary>
    Public Function LoadOPConsoleDoctor(ByVal slnocash As String, ByVal slnocredit As String) As DataTable
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtOPBill As New DataTable
        Dim strSql As String = ""

        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn
            strSql = "select Do_Code from Opbillvisitdocdetl "
            ' A row matches if either serial matches; a Nothing argument is bound as an empty
            ' string for that side.
            strSql = strSql & "where (opc_slnocash = ? or opc_slnocedit  = ?) "
            m_cmd.Parameters.AddWithValue("?", If(slnocash, ""))
            m_cmd.Parameters.AddWithValue("?", If(slnocredit, ""))
            m_cmd.CommandText = strSql
            Using dr As OleDbDataReader = m_cmd.ExecuteReader()
                dtOPBill.Load(dr)
            End Using
            Return dtOPBill
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records that a record is being edited by inserting one log row with the module, screen,
    ''' record key, machine, OS user, editing user code and database session id/serial, stamped with
    ''' the database time.
    ''' </summary>
    Public Function InsertBlockForEditing(ByVal Blockitem As OPBillDto, Optional ByVal mode As String = "") As Boolean
        Dim cs As New AppSettings
        Dim m_cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim trans As OleDbTransaction
        Dim i As Integer = 0
        Dim strSql As String = ""
        Try
            conn.ConnectionString = cs.GetConnectionString
            conn.Open()
            m_cmd.Connection = conn

            trans = conn.BeginTransaction()
            m_cmd.Transaction = trans
            With Blockitem
                ' The web session id is taken from the current ASP.NET session, not from the DTO,
                ' so it always names the session making this call.
                strSql = " insert into transblcklog ( trc_module , trc_screen , trc_pkslno , trc_MACHINE , trc_OSUSER , trc_EDUSCODE , trd_date , trn_orasid , trn_oraserial, Trc_Websessionid ) "
                strSql = strSql & " values ( ? , ? , ? , ? , ? , ? , sysdate , ? , ?,? )  "
                m_cmd.Parameters.AddWithValue("?", If(.trc_module, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trc_screen, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trc_pkslno, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trc_MACHINE, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trc_OSUSER, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trc_EDUSCODE, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trn_orasid, ""))
                m_cmd.Parameters.AddWithValue("?", If(.trn_oraserial, ""))
                ' The last placeholder takes the session id, which keeps the ten columns in line
                ' with nine "?" placeholders plus sysdate.
                m_cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session.SessionID, ""))
                m_cmd.CommandText = strSql
                m_cmd.ExecuteNonQuery()
            End With
            ' A failed insert is rolled back, logged, and returned as False, so the caller sees
            ' False rather than an exception.
            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            m_cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
