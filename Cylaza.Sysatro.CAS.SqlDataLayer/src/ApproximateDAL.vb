' Reads inpatient billing data from an Oracle database over OleDb: per-hospital inpatient
' parameters, the list of patients currently holding a bed, the details of one admission, and the
' room rent rows of one admission. Each public function works alone: it creates its own
' AppSettings, opens a connection from its connection string, builds SQL text with positional ?
' markers, and loads the rows into a new DataTable. Apart from the database, the only shared
' inputs are the session value "HoCode" and the "Multi" app setting. No call order is needed. On
' any exception a function logs through AppSettings.SaveTextToFile and returns Nothing instead of
' a table.
Imports System
Imports System.Reflection
Imports System.Web
Imports System.Data.OleDb

Imports System.Data
Imports System.Linq

Imports System.Configuration

Imports System.Math

Partial Public Class ApproximateDAL

    ''' <summary>
    ''' Returns the ipparam rows whose mh_code equals mhcode, usually one row, or an empty table if
    ''' none match. A Nothing mhcode is bound as an empty string, so it matches no row instead of
    ''' raising an error.
    ''' </summary>
    Public Function GetIPParamDetails(ByVal mhcode As String) As DataTable

        Dim _appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim dt As New DataTable
        Try

            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Several columns are wrapped in NVL so callers get defaults instead of nulls:
            ' doctor-visit fee 'N', next-day rent 'Y', half-day rent 'N', minimum hours 0 for
            ' half-day and 2 for full-day rent, grace hour '0', and second and third package
            ' discounts 0. All other columns are returned as stored and may be null.
            str = " select ipc_vscode , ipc_chief , ipc_1stasst , ipc_2ndasst , ipc_3rdasst , ipc_guest , ipc_anest , ipc_anest2 ,  "
            str += "ipc_nucode , ipc_medccode , ipc_pharmacy , ipc_bill , ipc_phcode , ipc_telephone , ipc_tlcode , "
            str += " ipc_ther , ipc_oper , ipc_medicine , nvl ( ipc_canteen , 'N' ) , ipc_canteencode ,"
            str += "nvl ( ipc_docvisit_fee_in_bill , 'N' ) ipc_docvisit_fee_in_bill , "
            str += "  ipc_doc_vs_code , nvl ( ipc_nextdayrent_inapprox , 'Y' ) ipc_nextdayrent_inapprox,"
            str += "NVL ( IPN_MINHRFORHALFDAYRENT , 0 ) IPN_MINHRFORHALFDAYRENT "
            str += "  , NVL ( IPN_MINHRFORFULLDAYRENT , 2 ) IPN_MINHRFORFULLDAYRENT , NVL ( IPC_HALFDAYROOMRENT , 'N' ) IPC_HALFDAYROOMRENT, NVL ( IPN_GRACEHOUR , '0' ) IPN_GRACEHOUR , "
            str += " IPN_NETDECROUND,IPN_CRDECROUND,Ipc_Packagemode,Nvl(Ipn_Secpackdiscount,0) Ipn_Secpackdiscount,Nvl(Ipn_Thdpackdiscount,0) Ipn_Thdpackdiscount "
            str &= "  from ipparam where mh_code = ?  "
            ' OleDb ignores parameter names and binds strictly by position, so each AddWithValue
            ' call must match the order of the ? markers in the final text.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))


            cmd.CommandText = str

            ' Load reads the whole result before the Using block closes the reader, and the reader
            ' closes before Finally disposes the connection.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' After logging, the caller receives Nothing. This differs from a hospital code with
            ' no ipparam row, which gives an empty table.
            _appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so the command and the connection are
            ' released on success and on failure.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns only the three rent-timing columns, with the same NVL defaults as GetIPParamDetails.
    ''' The hospital code comes from the session instead of an argument. Convert.ToString turns a
    ''' missing "HoCode" into an empty string, which yields an empty table rather than an exception.
    ''' </summary>
    Public Function GetRentFromIpParam() As DataTable

        Dim _appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim dt As New DataTable
        Try

            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            str = "   SELECT NVL ( IPN_MINHRFORHALFDAYRENT , 0 ) IPN_MINHRFORHALFDAYRENT, "
            str += "  NVL ( IPN_MINHRFORFULLDAYRENT , 2 ) IPN_MINHRFORFULLDAYRENT, NVL ( IPC_HALFDAYROOMRENT , 'N' ) IPC_HALFDAYROOMRENT FROM IPPARAM where MH_CODE= ? "
            ' This is the only ? in the query, so one parameter is enough.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            cmd.CommandText = str

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists admissions that are still open and whose patient still occupies a bed, for hospital
    ''' mhcode, with optional filters on patient number, name, doctor, nursing station and user
    ''' outlet. Parameters are added while the SQL text grows, so every optional clause adds its ?
    ''' and its value together. This keeps positional binding aligned however many filters are used.
    ''' </summary>
    Public Function GetPatientTypeDetails(Optional ByVal Nursing As String = "", Optional ByVal ptno As String = "", Optional ByVal ptName As String = "", Optional ByVal flag As Boolean = False, Optional ByVal uscode As String = "", Optional ByVal callFrom As String = "", Optional ByVal oucode As String = "", Optional ByVal nscode As String = "", Optional mhcode As String = "", Optional DoCode As String = "") As DataTable

        Dim _appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim dt As New DataTable
        'Multiregistration
        Dim vsitecode As Object
        Dim Multicomp As String
        Try

            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' ExecuteScalar returns the first column of the first HOSPITAL row. If the table has
            ' no rows it returns Nothing, Convert.ToString turns that into "", and the extra site
            ' filters below are skipped.
            str = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = str
            vsitecode = cmd.ExecuteScalar()
            'Multiregistration
            Multicomp = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multicomp) = True Then
                Multicomp = "N"
            End If


            ' Slno numbers the rows by nursing station description, then by name. LPAD left-pads
            ' the patient number with zeros to ten characters, so 12345 becomes 0000012345.
            str = "  SELECT ROW_NUMBER() OVER (ORDER BY NSC_DESC Asc,PTC_PTNAME ASC) AS Slno,LPAD(IPADMISS.PT_NO,10,'0') PT_NO  , SALUTATION.SAC_ALIAS ,"
            ' Alias and name are joined with a dot and doubled dots are collapsed. For example
            ' 'Mr.' and 'JOHN' give 'Mr..JOHN', then initcap gives 'Mr..John', and replace gives
            ' 'Mr.John'.
            str &= " replace( initcap(salutation.sac_alias||'.'||ipadmiss.PTC_PTNAME),'..','.') as PTC_PTNAME,BED.BDC_NO , "
            ' The derived Customer table is outer-joined. When an admission has no matching
            ' insurance row, its cu_code is null and NVL turns it into 'N', so Decode falls back
            ' to the admission's own customer code. Cuc_Name falls back the same way through a
            ' scalar lookup. insured is 'Y' whenever INS_SLNO is set.
            str &= " IPADMISS.IP_NO ,  IPADMISS.RC_CODE,Decode(Nvl(Customer.cu_code,'N'),'N',Ipadmiss.Cu_Code,Customer.Cu_Code) Cu_Code, decode(nvl(INS_SLNO,'N'),'N','N','Y')insured, "
            str &= "IPC_MHCODE,Decode(Nvl(Customer.cu_code,'N'),'N',(Select Cuc_Name From Customer Where Cu_Code = Ipadmiss.Cu_Code),Customer.Cuc_Name) Cuc_Name,PTC_Mobile,To_Char(Ipadmiss.Ipd_Date,'dd/MM/yyyy') Ipd_Date,Ipc_BystanderPhone "
            str &= "  FROM IPADMISS,SALUTATION,BED,"

            If Multicomp = "N" Then
                ' Chooses the billing customer per insurance row. With no TPA code it takes the
                ' insurer's customer; otherwise it takes the TPA's customer.
                str &= "(SELECT "
                str &= "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code, "
                str &= "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                str &= "FROM patinsurance , "
                str &= "  POLICYMASTER , "
                str &= "  ipadmiss, "
                str &= "  insurancemaster, "
                str &= "  schememast, "
                str &= "  Tpamaster, "
                str &= "  Customer "
                str &= "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                str &= "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                str &= "AND patinsurance.INS_SLNO  =ipadmiss.INS_SLNO "
                str &= "AND patinsurance.in_code   = insurancemaster.in_code "
                ' The (+) makes the TPA join optional, so insurance rows without a TPA code still
                ' qualify.
                str &= "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                str &= "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                str &= "AND Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) = Customer.Cu_Code "
                str &= "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                ' Only when the central-hospital flag is "Y" are the insurance and policy rows
                ' also limited to the session hospital. The two ? markers here come right after
                ' the mhcode marker, in that order.
                If Convert.ToString(vsitecode) = "Y" Then
                    str &= "   AND PATINSURANCE.PTC_MHCODE= ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                    str &= "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            Else
                ' The result is built from two halves joined by UNION ALL. One half takes
                ' insurance rows with no TPA and the other takes rows with a TPA, so each
                ' insurance row falls into at most one half. Both halves are always limited to the
                ' session hospital.
                str &= "(SELECT"
                str &= "  Insurancemaster.Cu_Code, "
                str &= "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                str &= "FROM patinsurance , "
                str &= "  POLICYMASTER , "
                str &= "  ipadmiss, "
                str &= "  insurancemaster, "
                str &= "  schememast, "
                str &= "  CUSTOMER "
                str &= "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                str &= "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                str &= "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                str &= "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                str &= "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                str &= "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                str &= "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                str &= "AND PATINSURANCE.PTC_MHCODE = ? "
                ' A missing "HoCode" session value makes ToString throw here. The catch block then
                ' logs it and the caller gets Nothing.
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND POLICYMASTER.MH_CODE   = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND PATINSURANCE.TP_CODE   IS NULL "
                str &= "UNION ALL "
                str &= "SELECT "
                str &= "  CUSTOMER.Cu_Code, "
                str &= "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                str &= "FROM PATINSURANCE, "
                str &= "  INSURANCEMASTER, "
                str &= "  POLICYMASTER, "
                str &= "  SCHEMEMAST, "
                str &= "  TPAMASTER, "
                str &= "  CUSTOMER, "
                str &= " ipadmiss "
                str &= "WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE "
                str &= "AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE "
                str &= "AND PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE "
                str &= "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                str &= "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                ' For TPA rows the insurer's customer is billed only when INC_BILLINGCUSTOMERINTPA
                ' is 'Y'. When it is null or any other value, the TPA's customer is billed.
                str &= "AND decode(nvl(INSURANCEMASTER.INC_BILLINGCUSTOMERINTPA,'N'),'Y', INSURANCEMASTER.CU_CODE,TPAMASTER.CU_CODE)  = CUSTOMER.CU_CODE "
                str &= "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                str &= "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                str &= "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                str &= "AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND POLICYMASTER.MH_CODE   = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)

            End If
            ' The derived table is given the alias Customer. In the outer query, Customer.Cu_Code,
            ' Cuc_Name and Ip_No therefore refer to this subquery and not to the base CUSTOMER
            ' table.
            str &= " ) Customer,"

            str &= "Rmall,Nurstation"
            str &= " WHERE SALUTATION.SA_CODE = IPADMISS.SA_CODE "
            ' Only open admissions are kept, through a null IPC_STATUS, and only beds held by a
            ' patient ('P') that have no release date, that is, current occupancy.
            str &= " AND IPADMISS.IPC_STATUS is null "
            str &= " and Ipadmiss.Ip_No = Customer.Ip_No(+) "
            str &= " and Ipadmiss.Ip_No = Rmall.Ip_No "
            str &= " and Bed.Bd_Code = Rmall.Bd_Code "
            str &= " and (Rmall.Rmc_Occupby = 'P' ) "
            str &= " and Rmall.Rmd_Relesedate Is Null "
            ' This marker comes after all the markers inside the subquery, so its value is added
            ' only after the subquery's values.
            str &= " and IPADMISS.IPC_MHCODE= ? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            If flag = True Then
                ' With flag set, ptno is a comma-separated list and each item gets its own marker.
                ' For example "12, '34'" splits into "12" and " '34'". Trimming spaces, then
                ' quotes, then spaces gives "12" and "34", and the clause becomes in (?,?).
                If ptno <> "" Then
                    Dim ptnoItems() As String = ptno.Split(","c)
                    str &= " and IPADMISS.PT_NO in (" + String.Join(",", Enumerable.Repeat("?", ptnoItems.Length)) + ") "
                    For Each ptnoItem As String In ptnoItems
                        cmd.Parameters.AddWithValue("?", ptnoItem.Trim().Trim("'"c).Trim())
                    Next
                End If
            Else
                If ptno <> "" Then
                    ' Without flag, the whole ptno string is bound as one value and compared as a
                    ' single patient number.
                    str &= " and IPADMISS.PT_NO in (?) "
                    cmd.Parameters.AddWithValue("?", ptno)
                End If
            End If

            If ptName <> "" Then
                ' The name is upper-cased and commas become spaces before the substring match, so
                ' "john,doe" searches for '%JOHN DOE%'.
                str &= " and IPADMISS.PTC_PTNAME LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", ptName.ToUpper.Replace(",", " "))
            End If


            If DoCode <> "" Then
                str &= " and IPADMISS.DO_CODE = ? "
                cmd.Parameters.AddWithValue("?", DoCode)
            End If

            ' This join always applies. It links each bed to its nursing station, which supplies
            ' NSC_DESC for the Slno ordering.
            str &= " and Nurstation.NS_CODE=BED.NS_CODE "
            If Nursing <> "" Then

                str &= " and Nurstation.NS_CODE = ? "
                cmd.Parameters.AddWithValue("?", Nursing)
            End If

            If callFrom = "NS" Then

                ' For callFrom "NS", beds are limited to nursing stations whose outlet is both
                ' assigned to uscode and equal to oucode. A Nothing uscode or oucode is bound as
                ' "", which matches no outlet.
                str &= " and  (Bed.Ns_Code in(select ns_code from nurstation where OU_CODE in (Select Ou_Code From Assign_Outlet Where Us_Code = ? and OU_CODE  = ?) )) "
                cmd.Parameters.AddWithValue("?", If(uscode, ""))
                cmd.Parameters.AddWithValue("?", If(oucode, ""))

                If nscode <> "" Then
                    str += " And Bed.Ns_Code = ? "
                    cmd.Parameters.AddWithValue("?", nscode)
                End If

            End If
            ' The text is assigned only once all clauses and their values are in place, so the
            ' text and the parameter list always match.
            cmd.CommandText = str
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the open admission with IP number ipno, joined with patient, bed, doctor, admission
    ''' type and billing customer details. The hospital filter inside the customer subquery uses the
    ''' session "HoCode" and not an argument.
    ''' </summary>
    Public Function GetPatientTypeDetailsByIpNo(ByVal ipno As String) As DataTable

        Dim _appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim dt As New DataTable
        'Multiregistration
        Dim vsitecode As Object
        Dim Multicomp As String
        Try

            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Same central-hospital flag and "Multi" default as in GetPatientTypeDetails. They
            ' pick the same two forms of the customer subquery.
            str = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = str
            vsitecode = cmd.ExecuteScalar()
            'Multiregistration
            Multicomp = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multicomp) = True Then
                Multicomp = "N"
            End If

            str = "  SELECT ROW_NUMBER() OVER (ORDER BY PTC_PTNAME ASC) AS Slno,IPADMISS.PT_NO pt_no , SALUTATION.SAC_ALIAS , "
            ' The date is formatted on a 12-hour clock with an AM/PM marker. Sex codes M, F and T
            ' become words, and O or any other value, including null, becomes 'Other'.
            str &= "to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy hh:mi:ss AM') AS IPD_DATE,IPADMISS.PTN_YEARAGE,IPADMISS.PTN_DAYAGE,IPADMISS.PTN_MONTHAGE, Decode(IPADMISS.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,DOCTOR.DOC_NAME, "
            str &= " salutation.SAC_ALIAS ||' '|| ipadmiss.PTC_PTNAME as PTC_PTNAME,BED.BDC_NO, ipadmiss.PTC_LOADD1,ipadmiss.PTC_LOADD2, ipadmiss.PTC_LOADD3, "
            str &= " IPADMISS.IP_NO,IPADMISS.RC_CODE,IPADMISS.cu_code, decode(nvl(INS_SLNO,'N'),'N','N','Y')insured,"
            ' AdmissionType is filled only when PTC_TYPE is 'C' or null, and is empty otherwise.
            ' Sc_Code and Ipc_Taxreq default to 'N'.
            str &= " IPC_MHCODE,CUSTOMER.CUC_NAME,Nvl(Sc_Code,'N') Sc_Code,PTC_TYPE,Nvl(Ipc_Taxreq,'N') Ipc_Taxreq,ipadmiss.prc_key,DECODE(nvl(PTC_TYPE,'C'),'C',ADC_Description,'') AdmissionType     "
            str &= " FROM IPADMISS,SALUTATION,BED,"

            ' Unlike the Multi form, this form has no TP_CODE IS NULL filter and has a single
            ' branch. The billing customer is still chosen per row by the Decode on the TPA code.
            If Multicomp = "N" Then
                str &= "(SELECT "
                str &= "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code, "
                str &= "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                str &= "FROM patinsurance , "
                str &= "  POLICYMASTER , "
                str &= "  ipadmiss, "
                str &= "  insurancemaster, "
                str &= "  schememast, "
                str &= "  Tpamaster, "
                str &= "  Customer "
                str &= "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                str &= "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                str &= "AND patinsurance.INS_SLNO  =ipadmiss.INS_SLNO "
                str &= "AND patinsurance.in_code   = insurancemaster.in_code "
                str &= "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                str &= "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                str &= "AND Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) = Customer.Cu_Code "
                str &= "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                If Convert.ToString(vsitecode) = "Y" Then
                    str &= "   AND PATINSURANCE.PTC_MHCODE= ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                    str &= "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            Else
                str &= "(SELECT"
                str &= "  Insurancemaster.Cu_Code, "
                str &= "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                str &= "FROM patinsurance , "
                str &= "  POLICYMASTER , "
                str &= "  ipadmiss, "
                str &= "  insurancemaster, "
                str &= "  schememast, "
                str &= "  CUSTOMER "
                str &= "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                str &= "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                str &= "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                str &= "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                str &= "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                str &= "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                str &= "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND POLICYMASTER.MH_CODE   = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND PATINSURANCE.TP_CODE   IS NULL "
                str &= "UNION ALL "
                str &= "SELECT "
                str &= "  CUSTOMER.Cu_Code, "
                str &= "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                str &= "FROM PATINSURANCE, "
                str &= "  INSURANCEMASTER, "
                str &= "  POLICYMASTER, "
                str &= "  SCHEMEMAST, "
                str &= "  TPAMASTER, "
                str &= "  CUSTOMER, "
                str &= " ipadmiss "
                str &= "WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE "
                str &= "AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE "
                str &= "AND PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE "
                str &= "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                str &= "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                str &= "AND decode(nvl(INSURANCEMASTER.INC_BILLINGCUSTOMERINTPA,'N'),'Y', INSURANCEMASTER.CU_CODE,TPAMASTER.CU_CODE)  = CUSTOMER.CU_CODE "
                str &= "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                str &= "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                str &= "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                str &= "AND POLICYMASTER.MH_CODE   = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            str &= " ) Customer,"

            ' The bed comes straight from IPADMISS.BD_CODE, not from current room occupancy.
            ' Doctor, admission type and customer are outer-joined, so missing values leave those
            ' columns null instead of dropping the admission.
            str &= "DOCTOR,ADMISSIONTYPE WHERE SALUTATION.SA_CODE = IPADMISS.SA_CODE  "
            str &= " and BED.BD_CODE = IPADMISS.BD_CODE and IPADMISS.IP_NO=CUSTOMER.IP_NO(+) and IPADMISS.DO_CODE=DOCTOR.DO_CODE(+) "
            str &= "And IPADMISS.IPC_ADMITTYPCODE =  ADMISSIONTYPE.AD_CODE(+)  "
            str &= " AND IPADMISS.IPC_STATUS is null AND IPADMISS.ip_no= ? "
            ' ipno is always the last marker, so its value is added after every subquery value.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))


            cmd.CommandText = str

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every RMRENTDETL row for the admission, labelled 'Room Charge', with the room type
    ''' description and a computed discount amount per row.
    ''' </summary>
    Public Function GetRoomRentalDetails(ByVal ipno As String) As DataTable

        Dim _appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim dt As New DataTable
        Try

            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            str = "SELECT 'Room Charge' RoomRent, RMRENTDETL.RDN_AMOUNT ,RDN_DISCOUNTPER,  "
            ' When the discount percent is 0 or null the discount is 0. Otherwise the percent is
            ' applied to the hourly rate if that rate is set, else to the amount. For example
            ' amount 2000, hourly rate 0 and 10 percent give 200, while hourly rate 150 and 10
            ' percent give 15.
            str &= "decode(nvl(RDN_DISCOUNTPER,0),0,0,decode(nvl(RMRENTDETL.RDN_HOURRATE,0),0,decode(nvl(RMRENTDETL.RDN_AMOUNT,0),0,0,(RMRENTDETL.RDN_AMOUNT * (RDN_DISCOUNTPER/100))),(RMRENTDETL.RDN_HOURRATE * (RDN_DISCOUNTPER/100)))) disamt,  "
            ' days is returned as the constant 0.00 for every row.
            str &= "  0.00 days,RMRENTDETL.PC_CODE ,RMRENTDETL.RM_SLNO , RMRENTDETL.IP_NO ,RMRENTDETL.BD_CODE , "
            str &= "  RMRENTDETL.RT_CODE , RMRENTDETL.RMC_OCCUPBY ,  "
            str &= "  rmrentdetl.rc_code,RDN_HOURRATE,nvl(RPC_SCHEME,'N') RPC_SCHEME,nvl(RDN_COPER,0)RDN_COPER,RDN_ORDER, "
            ' cobasedon is the constant 'N'. The minimum-hour and hour flags default to 'N' when
            ' null.
            str &= "  'N' cobasedon,nvl(rmc_minhourtaken,'N') rmc_minhourtaken,nvl(rmc_HOUR,'N')rmc_HOUR, "
            ' RM_PAKAGE is 'Y' only when RM_PKCODE is exactly four characters long, and 'N' for
            ' any other length or for null.
            str &= "  RM_PKCODE,decode(length(RM_PKCODE),4,'Y','N') RM_PAKAGE,ROOMTYPE.rtc_desc  "
            str &= "FROM RMRENTDETL,ROOMTYPE       "
            ' The room type join is optional, so rent rows whose RT_CODE has no ROOMTYPE row are
            ' still returned, with a null rtc_desc.
            str &= "WHERE  RMRENTDETL.IP_NO = ?  AND RMRENTDETL.RT_CODE=ROOMTYPE.RT_CODE(+) "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))


            cmd.CommandText = str

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


End Class
