Imports System.Data.SqlClient
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Public Class MedicineReturnDAL

    Public Function GetPharmacyDate(ByVal phcode As String) As String
        ' A fresh AppSettings supplies both the connection string and the error-log writer used in
        ' the Catch block; nothing is kept between calls.
        Dim settings As New AppSettings
        Dim sSql As String = ""
        ' The connection and command are created before Try so that Finally can dispose them even
        ' when opening the connection fails.
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim data As String = ""
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Oracle's to_char turns the outlet's PHD_WDATE into day/month/year text (MM is the
            ' month in Oracle formats), so the caller receives a string rather than a date and
            ' must parse it with the same pattern.
            sSql = " select to_char(pharmacy.PHD_WDATE,'dd/MM/yyyy') PHD_WDATE from pharmacy where ou_code ='" & SqlText(phcode) & "'  "
            cmd.CommandText = sSql
            ' ExecuteScalar returns only the first column of the first row; when no pharmacy row
            ' matches the outlet code it returns Nothing, which becomes a Nothing string rather
            ' than an error.
            data = cmd.ExecuteScalar
            ' Returning inside Try still runs Finally, so the connection is released before the
            ' caller gets the value.
            Return data
        Catch ex As Exception
            ' The log entry joins the declaring class and method names, read through reflection,
            ' with the exception message and HttpContext.Current.Request.RawUrl, so this logging
            ' step needs an active HTTP request to build its text.
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After logging, the failure is reported only as Nothing, so callers have to tell
            ' Nothing apart from a real date string.
            Return Nothing
        Finally
            ' Disposing an OleDb connection also closes it, which hands it back to the provider's
            ' connection pool.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetOpParam() As String
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim data As String = ""
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' No argument selects the hospital; the MH_CODE filter comes from the session value
            ' HoCode, so this method only works inside a request whose session already holds that
            ' key. The value goes through SqlText like any other literal.
            sSql = " select opc_char from VW_OPPARAM where MH_CODE='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            cmd.CommandText = sSql
            ' Only the first OPC_CHAR value is read even if the view returns several rows for the
            ' code; no row gives Nothing.
            data = cmd.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any error, whether a connection failure or a failing query, ends here as Nothing
            ' after the log entry.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetMedicineReturnMarkCheck(ByVal HoCode As String) As String
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim data As String = ""
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The HoCode argument is compared with PHAPARAM.OU_CODE, and PHC_MRETMARK is read
            ' without nvl, so a null flag reaches the String assignment as DBNull rather than as a
            ' default letter.
            sSql = " select PHC_MRETMARK from phaparam where PHAPARAM.OU_CODE='" & SqlText(HoCode) & "' "
            cmd.CommandText = sSql
            ' Converting DBNull to String raises InvalidCastException in Visual Basic, so a null
            ' flag is logged and returned as Nothing, the same as a database error; a missing row
            ' gives Nothing directly.
            data = cmd.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetPharmacyDetails(ByVal oucode As String) As DataTable
        Dim settings As New AppSettings
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sOrderBy As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The first column has no alias, so its DataTable column name is the Oracle expression
            ' text and callers have to read it by position. nvl supplies 'Y' for an unset
            ' PHC_MODITYPE and 0 for an unset return-day limit, while PHC_PREPRINT is returned as
            ' stored.
            sSql = " select nvl ( phc_moditype , 'Y' ) , phc_preprint , nvl ( phn_mretnlimitdays , 0 ) phn_mretnlimitdays  " & _
                            "from pharmacy where ou_code ='" & SqlText(oucode) & "'  "

            cmd.CommandText = sSql
            ' The Using block closes the reader before the connection is closed, and
            ' DataTable.Load copies every row, so the table stays usable after both are gone.
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            ' An outlet code with no pharmacy row yields an empty table, not Nothing; Nothing is
            ' reserved for failures.
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If con IsNot Nothing Then
                con.Dispose()
            End If
        End Try
    End Function
    Public Function GetPhaparamDetails(ByVal oucode As String, ByVal mhcode As String) As DataTable
        Dim settings As New AppSettings
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sOrderBy As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The comma join with the WHERE conditions below makes this an inner join between
            ' PHAPARAM and MULTIHOSPITAL, so a row comes back only when the outlet's parameter row
            ' and its hospital row both exist. Most flags are wrapped in nvl with 'Y' or 'N'
            ' defaults so callers see a letter instead of DBNull; several nvl expressions carry no
            ' alias and appear under their expression text.
            sSql = " select PHC_MRETMARK, psn_forw ,Nvl(Phc_Passreq,'N') Phc_Passreq, psn_back , phc_billno , phc_nameedit , phc_mretorder , psc_inactivereturn , nvl(PHC_NONSTOCKABLERET ,'Y') PHC_NONSTOCKABLERET ,  " & _
                         "nvl ( PHC_BARCODE , 'N' ) , nvl ( PHC_RECEIVED , 'N' ) , nvl ( PHC_PASSREQ , 'N' ) , phc_footer ,nvl(Phc_Received,'N')Phc_Received,  " & _
                         "nvl ( PHC_CASHTYPE , 'Y' ) , nvl ( PHC_CREDITTYPE , 'Y' ) , nvl ( PHC_COMPLITYPE , 'Y' ) , nvl ( PHC_IPPATENTTYPE , 'Y' ) ,  " & _
                         "nvl ( PHC_OPCREDITTYPE , 'Y' ) , nvl ( psn_cess , 0 ) , NVL ( PHC_SEP_CASHCOLLECTION , 'N' ) PHC_SEP_CASHCOLLECTION,NVL( PHC_RET_TOBILLOUTLETONLY , 'Y' ) PHC_RET_TOBILLOUTLETONLY,   " & _
                          "nvl(Multihospital.MHC_TAXONNET,'N')MHC_TAXONNET, "
            ' The hospital-level tax settings follow; MHC_GSTIN defaults to a single space rather
            ' than null, so a blank registration still arrives as text.
            sSql = sSql & "nvl(Multihospital.MHC_PHTAXCALCINPATIENTMODE,'N')MHC_PHTAXCALCINPATIENTMODE, "
            sSql = sSql & "nvl(Multihospital.MHC_GSTIN,' ')MHC_GSTIN, "
            sSql = sSql & "nvl(Multihospital.MHC_GST,'N')MHC_GST, "
            ' Pcn_Creditdecround has no table prefix; nvl gives 0 when it is null, so callers
            ' receive a number without a null check.
            sSql = sSql & "nvl(Multihospital.MHC_USERCASHSHIFT,'N') MHC_USERCASHSHIFT,nvl(Multihospital.MHC_DIGITALBILL,'N') MHC_DIGITALBILL,Nvl(Pcn_Creditdecround,0) Pcn_Creditdecround "
            ' Phc_Mhcode = Mh_Code ties each parameter row to its hospital row.
            sSql = sSql & "from phaparam,Multihospital where  Phaparam.Phc_Mhcode = Multihospital.Mh_Code "
            ' Both the outlet and the hospital code must match, so a mismatched pair returns an
            ' empty table rather than an error.
            sSql = sSql & "and phaparam.ou_code ='" & SqlText(oucode) & "' "
            sSql = sSql & "and phaparam.PHC_MHCODE='" & SqlText(mhcode) & "' "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If con IsNot Nothing Then
                con.Dispose()
            End If
        End Try
    End Function


    Public Function GeneratePharmacyReturnBillNo(ByVal v_rpccacr As String, ByVal v_patient As String, ByVal oucode As String, ByVal v_billno As String) As String
        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim comd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim strquerys As String = ""
        Dim data As String = ""
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            comd.Connection = con
            ' A transaction is opened on the connection; OleDb then refuses to run a command on
            ' that connection unless the command's Transaction property points to it, which the
            ' next line sets.
            trans = con.BeginTransaction
            comd.Transaction = trans
            ' GEN_PHA_MRETNO is an Oracle function selected from DUAL, the one-row table, so
            ' exactly one value comes back; the four arguments are passed as quoted text in this
            ' order, and the number itself is produced inside the database.
            strquerys = "SELECT GEN_PHA_MRETNO('" & SqlText(v_rpccacr) & "','" & SqlText(v_patient) & "','" & SqlText(oucode) & "','" & SqlText(v_billno) & "') FROM DUAL"
            comd.CommandText = strquerys
            ' Concatenating with an empty string turns a DBNull or Nothing result into an empty
            ' string, so a successful call returns text; Nothing appears only from the Catch
            ' block.
            data = comd.ExecuteScalar & ""
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            comd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetDatatableForCustomer(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim UserGroup As New List(Of UserGroupDto)
        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim query As String = ""
        Dim sOrderBy As String = ""
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            query = "SELECT CU_CODE,CUC_NAME"
            ' WHERE 1=1 is always true and lets each optional condition be appended with a leading
            ' And without checking whether it is the first.
            query = query & " FROM CUSTOMER where 1=1"
            ' sFilterConditions is inserted as raw SQL, not through SqlText, so callers must pass
            ' a complete predicate with its literals already quoted, for example CUC_NAME LIKE
            ' 'A%'; an empty string leaves every customer row in the result.
            If sFilterConditions.Length > 0 Then
                query = query & " And " & sFilterConditions
            End If
            ' Rows are sorted by CUC_NAME so the list comes back in name order.
            query = query & " order by CUC_NAME"
            cmd.CommandText = query
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            ' This Catch block has no Return, so after logging the function ends with its default
            ' value, Nothing.
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                    " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetPtName(Optional ByVal ptno As String = "", Optional ByVal ptname As String = "") As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim trans As OleDb.OleDbTransaction
        Dim SCODE As String = ""

        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The query runs under a transaction started on this connection, and OleDb needs the
            ' command's Transaction set once one is open.
            trans = con.BeginTransaction()
            cmd.Transaction = trans
            ' nvl(x,'') does not turn nulls into text in Oracle, because Oracle treats the empty
            ' string as NULL; SC_CODE and INS_SLNO therefore still arrive as DBNull when a patient
            ' has no visit row.
            SCODE = " select patient.SA_CODE,salutation.SAC_ALIAS,patient.ptc_ptname,nvl(visitmast.sc_code,'')sc_code,nvl(visitmast.ins_slno,'')ins_slno,patient.ptc_mobile,patient.ptc_email from patient,salutation,visitmast "
            ' The (+) marks an Oracle outer join: a patient without a salutation still appears,
            ' with a null SAC_ALIAS.
            SCODE = SCODE & "where patient.sa_code=salutation.sa_code(+) "
            ' The patient number must match exactly while the name matches anywhere inside
            ' PTC_PTNAME; with the default empty name the pattern is '%%', which matches any
            ' non-null name, so the number alone decides.
            SCODE = SCODE & "and patient.pt_no ='" & SqlText(ptno) & "' and  patient.ptc_ptname  like '%" & SqlText(ptname) & "%' "
            ' Each visit produces its own row, newest VSD_DATE first, so the first row carries the
            ' latest visit's scheme and insurance values.
            SCODE = SCODE & "and patient.pt_no=visitmast.pt_no(+)  order by visitmast.VSD_DATE desc "
            cmd.CommandText = SCODE
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                               " Exception Path : " &
                               System.Web.HttpContext.Current.Request.RawUrl & " - " &
                               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    
    Public Function GetPatientPharmacyBillDetails(ByVal pt_no As String, ByVal pt_name As String, ByVal billno As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String, ByVal p_oucode As String, Optional ByVal billedFromOtherOutlet As String = "") As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' BMD_DATE is formatted with a 12-hour clock and an AM or PM marker, so the text does
            ' not sort like the date; the ORDER BY at the end uses the real date column instead.
            sSql = "  SELECT   PBILLMAST.BMC_SLNO,TO_CHAR(PBILLMAST.BMD_DATE , 'dd/MM/yyyy hh:mi:ss AM') BMD_DATE ,          PBILLMAST.BM_NO , NVL(pbillmast.PT_NO,'')PT_NO ,  "
            ' The CASE maps the stored payment code to a label: C gives Cash, R Credit, I
            ' Inpatient and M Complimentary, and every other value, null included, falls into OP
            ' Credit. The raw letter is kept under the alias cacr.
            sSql = sSql & "    PBILLMAST.HOC_PTNAME , PBILLMAST.BMC_CACR cacr,      case "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='C'  then 'Cash' "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='R'  then 'Credit' "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='M'  then 'Complimentary'  "
            sSql = sSql & "   else 'OP Credit' "
            sSql = sSql & "   end as BMC_CACR ,DOCTOR.DO_CODE, "
            sSql = sSql & " DOCTOR.DOC_NAME ,          PBILLMAST.BMN_NETAMT ,PBILLMAST.RPN_FINALPTPAYABLE,          PBILLMAST.BMC_CANCEL   ,     "
            ' decode(SC_CODE, NULL, 'N', 'Y') returns N when the bill has no scheme code and Y
            ' otherwise; Oracle's decode treats two nulls as equal, which makes this test work.
            sSql = sSql & " PBILLMAST.BMc_slNO,   PHARMACY.PH_CODE,        PHARMACY.PHC_NAME,decode(SC_CODE, NULL, 'N', 'Y') AS SCHEME,NVL(PBILLMAST.SA_CODE,'') SA_CODE,"
            ' totalAmt adds the net amount to both sale-tax and both cess columns, each defaulted
            ' to 0: a bill with net 100, one sale tax of 5, one cess of 1 and the other two null
            ' totals 106.
            sSql = sSql & " nvl(SALUTATION.SAC_DESC,'') SAC_DESC,PBILLMAST.BMC_IPOP,(nvl(BMN_NETAMT,0)+nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+NVL(BMN_CESSCH,0)+NVL(BMN_CESSCR,0)) totalAmt,PBILLMAST.IP_NO   "
            ' DOCTOR is an inner join, so a bill whose DO_CODE has no doctor row is left out of
            ' the search, while a missing salutation only blanks SAC_DESC.
            sSql = sSql & " FROM PBILLMAST ,        DOCTOR  ,         PHARMACY ,SALUTATION   WHERE ( DOCTOR.DO_CODE = PBILLMAST.DO_CODE )  AND pbillmast.SA_CODE=SALUTATION.SA_CODE(+) "
            ' Cancelled bills are excluded, and a null cancel flag counts as not cancelled because
            ' of the nvl.
            sSql = sSql & " and        ( PBILLMAST.OU_CODE=PHARMACY.OU_CODE ) AND   nvl( pbillmast.bmc_Cancel,'N') = 'N'       "
            ' Each search field narrows the result only when it is non-empty; with all three empty
            ' the date range and hospital alone decide what comes back.
            If pt_no <> "" Then
                sSql = sSql & " AND ( PBILLMAST.pt_no ='" & SqlText(pt_no) & "' )  "
            End If
            If pt_name <> "" Then
                ' The name filter is a substring match, so part of a name finds every bill whose
                ' patient name contains it.
                sSql = sSql & " AND ( PBILLMAST.HOC_PTNAME  like '%" & SqlText(pt_name) & "%' )  "
            End If
            If billno <> "" Then
                sSql = sSql & " AND ( PBILLMAST.BM_NO ='" & SqlText(billno) & "' )  "
            End If
            ' The range runs from midnight on the from-day to 23:59:59 on the to-day, so equal
            ' dates return that whole day; the invariant culture keeps the digits and separators
            ' in the pattern that to_date expects, whatever culture the server runs under.
            sSql = sSql & "  AND    (PBILLMAST.BMD_DATE) between TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59 ', 'dd/MM/yyyy hh24:mi:ss') "

            ' The hospital filter is applied on every search.
            sSql = sSql & "AND (pbillmast.mh_code = '" & SqlText(p_mhcode) & "')  "
            ' The outlet filter is added only when the flag is exactly Y; any other value lets
            ' bills from every outlet of the hospital through, and p_oucode then plays no part.
            If billedFromOtherOutlet = "Y" Then
                sSql = sSql & " AND (pbillmast.ou_code = '" & SqlText(p_oucode) & "') "
            End If
            ' Ordering by date, then bill number, gives a chronological list with a fixed order
            ' for bills of the same moment.
            sSql = sSql & "order by PBILLMAST.BMD_DATE, PBILLMAST.BM_NO  "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetPatientPharmacyBillDetails(ByVal bmcslno As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' One row is returned for each bill line of the listed bills, joined with its item,
            ' bill header and category, so the header columns repeat on every line.
            sSql = "   SELECT  MEDDESC.MC_CODE ,      "
            sSql = sSql & "          PBILLDETL.IT_CODE ,     "
            sSql = sSql & "          PBILLDETL.ITC_BATCHNO ,   "
            ' nvl with '0' written as text relies on Oracle converting the string to the numeric
            ' column type, so the column is still a number.
            sSql = sSql & "          nvl(PBILLDETL.BDN_QTY,'0')BDN_QTY ,      "
            sSql = sSql & "          nvl(PBILLDETL.BDN_LOOSE,'0')BDN_LOOSE ,       "
            sSql = sSql + "          nvl(PBILLDETL.ITN_MRP,'0')ITN_MRP , PBILLDETL.ITN_ACTMRP,         "
            sSql = sSql & "          PBILLDETL.OU_CODE ,          "
            sSql = sSql & "          PBILLDETL.BM_NO ,          "
            sSql = sSql & "          PBILLDETL.BMC_SLNO ,     "
            sSql = sSql & "          PBILLDETL.PC_CNTRCODE ,   "
            sSql = sSql & "          to_char(PBILLDETL.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE ,   "
            sSql = sSql & "          to_char(PBILLDETL.BMD_DATE,'dd/MM/yyyy') BMD_DATE  ,       "
            sSql = sSql & "          PBILLDETL.BMC_CACR ,      "
            sSql = sSql & "          to_char(PBILLDETL.ITD_DOCDT,'dd/MM/yyyy') ITD_DOCDT ,    "
            sSql = sSql & "          PBILLDETL.ITC_DOCTYPE ,   "
            sSql = sSql & "          PBILLDETL.ITN_PRATE ,    "
            sSql = sSql & "          PBILLDETL.ITN_STRIP ,     "
            sSql = sSql & "          PBILLDETL.BDC_CANCEL ,            "
            sSql = sSql & "          PBILLDETL.ITC_SLNO ,            "
            sSql = sSql & "          PBILLDETL.SU_CODE , "
            sSql = sSql & "          PBILLDETL.ITN_PACK ,        "
            sSql = sSql & "          PBILLDETL.TX_CODE ,          "
            sSql = sSql & "          PBILLDETL.ITC_DOCNO ,         "
            sSql = sSql & "          MEDDESC.ITC_BREAKABLE ,    "
            sSql = sSql & "          MEDDESC.ITN_BREAKQTY ,    "
            sSql = sSql & "          PBILLDETL.MCC_STOCKABLE ,   "
            sSql = sSql & "          PBILLDETL.MCC_BATCHRQD ,     "
            sSql = sSql & "          PBILLDETL.TXN_SALPER ,         "
            sSql = sSql & "          PBILLDETL.BDN_AMOUNT ,          "
            sSql = sSql & "          PBILLDETL.BDN_QOH ,         "
            sSql = sSql & "          PBILLDETL.BDN_LQOH ,       "
            sSql = sSql & "          PBILLDETL.ITC_PURTYPE ,     "
            sSql = sSql & "          PBILLDETL.ITC_MRPTYPE ,     "
            sSql = sSql & "          PBILLDETL.BDN_RETQTY ,       "
            sSql = sSql & "          PBILLDETL.BDN_RETLOS ,        "
            sSql = sSql & "          PBILLDETL.ITN_ACTMRP     , "
            sSql = sSql & "          PBILLDETL.BDN_SLNO     , "
            ' qty is the part of the line not yet returned: 10 billed and 3 returned gives 7.
            ' Neither side is wrapped in nvl, so a null BDN_RETQTY makes qty null rather than the
            ' billed quantity.
            sSql = sSql & "          nvl(pbillmast.bmn_disper,'0')bmn_disper,(PBILLDETL.BDN_QTY- PBILLDETL.BDN_RETQTY ) qty, nvl(PBILLDETL.RPN_COPAYMENT,'0')RPN_COPAYMENT,"
            sSql = sSql & "          pbillmast.do_code, meddesc.itc_Desc,nvl(pbillmast.bmc_ipop,'OP')bmc_ipop,pbilldetl.ITN_ORIGINALMRP,nvl(pbilldetl.BMN_SALETAX,'0')detlsaletax,nvl(pbilldetl.BMN_CESS,'0')detlcess, "
            ' The same discount column is returned twice, as BMN_DISAMT and detldiscamt, so both
            ' column names exist in the table.
            sSql = sSql & "          nvl(pbilldetl.BMN_DISAMT,'0')BMN_DISAMT,nvl(pbilldetl.BMN_DISAMT,'0') detldiscamt, "
            sSql = sSql & "          pbilldetl.BMN_DISPER,RPC_SCHEME,RPN_COPAYMENTPER,nvl(pbillmast.sc_code,'')sc_code,INS_SLNO,pdn_barcode,             "
            sSql = sSql & "          PBC_ITC_BREAKABLE,PBN_ITN_BREAKQTY, "
            ' cacr carries the label from the same code mapping as the bill search, while bmc_cacr
            ' keeps the raw letter.
            sSql = sSql & "          pbillmast.vsc_slno    vsc_slno    ,   nvl(pbillmast.BMN_OUTCOLL,'0')BMN_OUTCOLL,nvl(pbillmast.bmn_netamt,'0')bmn_netamt,pbillmast.bmc_cacr,  case "
            sSql = sSql & "          when PBILLMAST.BMC_CACR  ='C'  then 'Cash' "
            sSql = sSql & "          when PBILLMAST.BMC_CACR  ='R'  then 'Credit' "
            sSql = sSql & "          when PBILLMAST.BMC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql & "          when PBILLMAST.BMC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql & "          else 'OP Credit' "
            sSql = sSql & "          end as cacr ,"
            sSql = sSql & "          nvl(pbillmast.dmc_slno,'')dmc_slno,nvl( pbillmast.BMN_MRETAMT,0) BMN_MRETAMT,pbillmast.BMC_CHQNO,pbillmast.BMN_CHEQUE, nvl(pbillmast.ins_slno,'')ins_slno, "
            sSql = sSql & "          to_char(pbillmast.BMD_CHQDATE,'dd/MM/yyyy') BMD_CHQDATE, "
            sSql = sSql & "          pbillmast.BMC_ACCNO, pbillmast.BMC_NAME, pbillmast.BMN_CARD, BMC_CARDNO, BMC_CARDNAME, "
            sSql = sSql & "          pbillmast.IP_NO IP_NO ,pbc_ipoppkcode, nvl(pbc_ipoppakage,'N') pbc_ipoppakage,pbilldetl.BDN_REFUNDOP,MEDCATEGORY.MCC_ALIAS,  "
            sSql = sSql & "          pbillmast.BMN_SALETAXCR ,pbillmast.BMN_CESSCR , pbillmast.BMN_SALETAXCH ,pbillmast.BMN_CESSCH,pbillmast.BMC_OSUSER,   "
            ' '0' Qty, '0' Loose, '' mrno and '' mrcslno are constant columns; they give the
            ' loaded table columns for return quantities and a return number that the query itself
            ' does not fill.
            sSql = sSql & "          pbillmast.BMC_MODULE,pbillmast.BMC_MACHINE ,PBILLdetl.BMN_CESS,pbilldetl.BMN_SALETAX, '0' Qty,'0' Loose,'' mrno,'' mrcslno,NVL(pbillmast.PT_NO,'')PT_NO,NVL(pbillmast.CU_CODE,'')CU_CODE,NVL(CUSTOMER.CUC_NAME,'')CUC_NAME, TAX.TXC_DESC TaxDesc, PBILLDETL.BDC_TAXONNET, "
            sSql = sSql & "           NVL(PBILLDETL.BDN_CGSTPER , 0) BDN_CGSTPER , NVL( PBILLDETL.BDN_SGSTPER , 0 ) BDN_SGSTPER,nvl(PBILLDETL.PBN_CESSPER,0) PBN_CESSPER, "
            ' PTC_EMAIL is a constant empty string, which Oracle returns as NULL, and PTC_MOBILE
            ' is taken from the bill's own mobile number.
            sSql = sSql & "           '' PTC_EMAIL,pbillmast.BMC_MOBILENO PTC_MOBILE,nvl(PBILLDETL.BDN_IGSTPER,0) BDN_IGSTPER "
            sSql = sSql & "          FROM PBILLDETL ,            "
            sSql = sSql & "          MEDDESC     , "
            sSql = sSql & "          pbillmast,MEDCATEGORY, CUSTOMER, TAX "
            ' MEDDESC is an inner join, so lines whose item has no description row are dropped;
            ' category, customer and tax are outer joins and only blank their own columns.
            sSql = sSql & "          WHERE ( MEDDESC.IT_CODE = PBILLDETL.IT_CODE ) and  MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE(+) and        "
            sSql = sSql & "            ( pbillmast.bmc_slno = pbilldetl.bmc_slno) and (pbillmast.CU_CODE=CUSTOMER.CU_CODE(+)) and "
            ' BindList turns the comma-separated bmcslno into one positional parameter per entry,
            ' so a list such as B1,B2 becomes IN (?,?); these are the only parameters on the
            ' command, so their order matches the placeholders.
            sSql = sSql & "             ( ( PBILLDETL.BMC_SLNO in (" & BindList(cmd, bmcslno) & ") ) ) and PBILLDETL.TX_CODE=TAX.TX_CODE(+) "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetIPPatientDetails(ByVal ipno As String, ByVal oucode As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' One row per bill of an inpatient at one outlet, with the payment label from the
            ' usual code mapping.
            sSql = "    select PHC_NAME,to_char(bmd_date,'dd/MM/yyyy') bmd_date,bm_no,bmc_cacr, case "
            sSql = sSql & "   when pbillmast.BMC_CACR  ='C'  then 'Cash' "
            sSql = sSql & "   when pbillmast.BMC_CACR  ='R'  then 'Credit' "
            sSql = sSql & "   when pbillmast.BMC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql & "   when pbillmast.BMC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql & "   else 'OP Credit' "
            sSql = sSql & "   end as cacr ,"
            ' 'N' selection is a constant column, so each row starts with an unset selection value
            ' in the table.
            sSql = sSql & "bmc_slno,'N' selection,dmc_slno,pbillmast.ou_code, "
            sSql = sSql & "decode(SC_CODE, NULL, 'N', 'Y') AS SCHEME "
            sSql = sSql & "from pbillmast,pharmacy  "
            sSql = sSql & "where pbillmast.ou_code=pharmacy.ou_code and  "
            ' Cancelled bills are skipped, with a null flag counted as not cancelled.
            sSql = sSql & "nvl(bmc_cancel,'N') ='N' and "
            ' The newest bill comes first, and bills of the same date are ordered by bill number
            ' descending.
            sSql = sSql & "ip_no='" & SqlText(ipno) & "' and pbillmast.ou_code='" & SqlText(oucode) & "' order by bmd_date desc,bm_no desc "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                    " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function findIpno(ByVal ptno As String) As String


        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand


        Dim sQry As String = ""
        Dim data As String = ""
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' FIND_ADMIT_IPNO is a database function called with the patient number and the
            ' session's HoCode, so this needs a request with that session key; the search itself
            ' happens in the database.
            sQry = " select  " & _
                          "FIND_ADMIT_IPNO('" & SqlText(ptno) & "','" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "') from dual "
            cmd.CommandText = sQry
            ' IIf turns a DBNull result into an empty string, so a patient for whom the function
            ' finds nothing gets an empty string rather than an error.
            data = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                  " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String

        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim StrSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        ' '0' is the answer kept when the validation function yields null.
        Dim no As String = "0"
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            sSql = settings.GetClinicalUser
            cmd.Connection = con
            ' VALD_PTNO decides validity inside the database; this method only passes the number
            ' and returns the function's result as text.
            StrSql = "Select VALD_PTNO('" & SqlText(Pt_No) & "') from dual "
            cmd.CommandText = StrSql
            ' The empty Then branch leaves no at '0' for a DBNull result; only a non-null value
            ' replaces it.
            If IsDBNull(cmd.ExecuteScalar) Then
            Else
                no = cmd.ExecuteScalar
            End If
            Return no
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                       " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the lookups above, a failure is rethrown wrapped in a new Exception with the
            ' message 'Failed ', keeping the original as InnerException, so callers cannot mistake
            ' an error for a '0' answer.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function CheckDeathOfPatient(ByVal Pt_No As String) As String

        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim StrSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim no As String = "0"
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            sSql = settings.GetClinicalUser
            cmd.Connection = con
            ' count(*) returns exactly one row, so the result is never null: '0' when DEATHREGMAST
            ' has no row for the patient, '1' for one row, and so on.
            StrSql = "Select count ( *)  from  DEATHREGMAST where pt_no ='" & SqlText(Pt_No) & "'"
            cmd.CommandText = StrSql
            ' The numeric count becomes its text form through the String assignment.
            no = cmd.ExecuteScalar
            Return no
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                       " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are rethrown wrapped, as in CheckValidOpNumber, so a failed check is not read
            ' as a zero count.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function MedReturnStatusAfterDischarge(ByVal mhcode As String) As String


        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand


        Dim sQry As String = ""
        Dim data As String = ""
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' nvl makes an unset IPC_IPMEDRET_AFT_DISCHARGE read as 'Y'; only a hospital with no
            ' IPPARAM row at all gives Nothing.
            sQry = "  select nvl(ipc_ipmedret_aft_discharge,'Y') ipc_ipmedret_aft_discharge from ipparam  where mh_code = '" & SqlText(mhcode) & "'  "
            cmd.CommandText = sQry
            data = cmd.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                  " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetBillGeneratedStatus(ByVal docode As String, ByVal visitslno As String, ByVal mhcode As String) As String


        Dim settings As New AppSettings
        ' In this method con holds the command and cmd holds the connection.
        Dim con As New OleDb.OleDbCommand
        Dim cmd As New OleDb.OleDbConnection


        Dim sQry As String = ""
        Dim data As String = ""
        Try
            ' The command is attached to the connection before it is opened; OleDb only needs the
            ' connection open at the moment the command runs.
            con.Connection = cmd
            cmd.ConnectionString = settings.GetConnectionString
            cmd.Open()
            ' VISIT_DOCTORS is outer-joined on its VSC_SLNOUNIQ column, and nvl turns an unset
            ' bill status into 'N'.
            sQry = " select nvl(VSC_BILLSTATUS,'N')  from VISITKEY,VISIT_DOCTORS   "
            sQry = sQry & "where visitkey.VSC_SLNO = VISIT_DOCTORS.VSC_SLNOUNIQ(+) and                         "
            sQry = sQry & "do_code ='" & SqlText(docode) & "' "
            sQry = sQry & " and  VISITKEY.VSC_SLNO ='" & SqlText(visitslno) & "'  "
            sQry = sQry & " and VISITKEY.vsc_mhcode='" & SqlText(mhcode) & "'  "
            con.CommandText = sQry
            ' Only the first row's status is returned; no matching visit gives Nothing.
            data = con.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                  " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function
    Public Function GetBillGeneratedStatusByDate(ByVal billdate As DateTime, ByVal ptno As String, ByVal mhcode As String) As String


        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbCommand
        Dim cmd As New OleDb.OleDbConnection


        Dim sQry As String = ""
        Dim data As String = ""
        Try
            con.Connection = cmd
            cmd.ConnectionString = settings.GetConnectionString
            cmd.Open()
            ' MAX over the day's visits gives 'Y' if any visit of that patient in the hospital has
            ' VSD_BILLGENERATED set to 'Y', because 'Y' sorts after 'N': visits flagged N and Y
            ' together give Y.
            sQry = "     select max(nvl(VSD_BILLGENERATED,'N'))  from VISITKEY "
            ' The date is formatted with the invariant culture and bounded by 00:00:00 and
            ' 23:59:59, so every visit on that calendar day counts whatever its time.
            sQry = sQry & "    where VISITKEY.VSD_DATE between  to_date('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sQry = sQry & " and to_date('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQry = sQry & "    and VISITKEY.pt_no='" & SqlText(ptno) & "' "
            sQry = sQry & "    and VISITKEY.vsc_mhcode='" & SqlText(mhcode) & "' "
            con.CommandText = sQry
            ' With no visits that day the MAX aggregate still returns one row, holding NULL, which
            ' reaches the String assignment as DBNull.
            data = con.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                  " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function

    Public Function GetLooseQuantity(ByVal bmcslno As String, ByVal doctype As String, ByVal itcode As String, ByVal itcslno As String, ByVal docno As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try

            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Besides the billed quantities, blqty and blqtyloos give what is still returnable: 10
            ' strips billed with 4 returned gives blqty 6, and 5 loose units with 2 returned gives
            ' blqtyloos 3; nvl counts missing values as 0.
            sSql = "     select  nvl( BDN_QTY ,0 )BDN_QTY, nvl(BDN_LOOSE , 0 )BDN_LOOSE, ( nvl ( BDN_QTY , 0 ) - nvl ( BDN_RETQTY , 0 ) ) blqty , nvl ( BDN_LOOSE , 0 ) - nvl ( BDN_RETLOS , 0 ) blqtyloos from  "
            ' BMC_SLNO, ITC_DOCTYPE, IT_CODE, ITC_SLNO and ITC_DOCNO together pick one bill line;
            ' several rows come back only if that combination repeats.
            sSql = sSql & "pbilldetl where BMC_SLNO ='" & SqlText(bmcslno) & "' and ITC_DOCTYPE ='" & SqlText(doctype) & "'  "
            sSql = sSql & "and IT_CODE ='" & SqlText(itcode) & "' and ITC_SLNO ='" & SqlText(itcslno) & "' and ITC_DOCNO ='" & SqlText(docno) & "'  "
            cmd.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetPatientPharmacyBill(ByVal bmcslno As String, ByVal p_mhcode As String, ByVal p_oucode As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' BMD_DATE is returned as a real date here, not as formatted text as in the bill
            ' search.
            sSql = "  SELECT   PBILLMAST.BMC_SLNO,PBILLMAST.BMD_DATE ,          PBILLMAST.BM_NO ,           "
            sSql = sSql & "   PBILLMAST.PT_NO ,          PBILLMAST.HOC_PTNAME , PBILLMAST.BMC_CACR cacr,      case "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='C'  then 'Cash' "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='R'  then 'Credit' "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql & "   when PBILLMAST.BMC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql & "   else 'OP Credit' "
            sSql = sSql & "   end as BMC_CACR ,DOCTOR.DO_CODE,"
            sSql = sSql & " DOCTOR.DOC_NAME ,          PBILLMAST.BMN_NETAMT ,          PBILLMAST.BMC_CANCEL   ,     "
            sSql = sSql & " PBILLMAST.BMc_slNO,   PHARMACY.PH_CODE,        PHARMACY.PHC_NAME,decode(SC_CODE, NULL, 'N', 'Y') AS SCHEME ,   "
            sSql = sSql & "          pbillmast.bmn_disper,"
            sSql = sSql & "          pbillmast.do_code,pbillmast.bmc_ipop, "
            sSql = sSql & "          pbillmast.sc_code,pbillmast.INS_SLNO,             "
            sSql = sSql + "          pbillmast.vsc_slno    vsc_slno    ,   pbillmast.BMN_OUTCOLL,pbillmast.bmn_netamt,pbillmast.bmc_cacr,  case "
            sSql = sSql + "          when PBILLMAST.BMC_CACR  ='C'  then 'Cash' "
            sSql = sSql + "          when PBILLMAST.BMC_CACR  ='R'  then 'Credit' "
            sSql = sSql + "          when PBILLMAST.BMC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql + "          when PBILLMAST.BMC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql + "          else 'OP Credit' "
            sSql = sSql + "          end as cacr ,"
            sSql = sSql + "          pbillmast.dmc_slno,nvl( pbillmast.BMN_MRETAMT,0) BMN_MRETAMT,pbillmast.BMC_CHQNO,pbillmast.BMN_CHEQUE,"
            sSql = sSql + "          to_char(pbillmast.BMD_CHQDATE,'dd/MM/yyyy') BMD_CHQDATE,   "
            sSql = sSql + "          pbillmast.BMC_ACCNO, pbillmast.BMC_NAME, pbillmast.BMN_CARD, pbillmast.BMC_CARDNO, pbillmast.BMC_CARDNAME, "
            sSql = sSql + "          pbillmast.IP_NO IP_NO,   "
            sSql = sSql + "          nvl(pbillmast.BMN_SALETAXCR,'0')BMN_SALETAXCR1 ,nvl(pbillmast.BMN_CESSCR,'0')BMN_CESSCR1 , nvl(pbillmast.BMN_SALETAXCH,'0')BMN_SALETAXCH1 ,nvl(pbillmast.BMN_CESSCH,'0')BMN_CESSCH1,pbillmast.BMC_OSUSER,   "
            sSql = sSql + "          pbillmast.BMC_MODULE,pbillmast.BMC_MACHINE ,to_char(pbillmast.BMD_EXPDATE,'dd/MM/yyyy') BMD_EXPDATE, pbillmast.PC_CNTRCODE, "
            ' The IGST columns come from PBILLDETL, and the join with PBILLDETL below yields one
            ' row per bill line, repeating the header values on each.
            sSql = sSql + "          nvl(PBILLDETL.BDN_IGSTPER,0) BDN_IGSTPER , nvl(PBILLDETL.BDN_IGSTAMT,0) BDN_IGSTAMT,nvl(PBILLMAST.BMC_IGSTBILL,'N') BMC_IGSTBILL , nvl(PBILLMAST.BMN_IGSTAMT,0) BMN_IGSTAMT   "
            sSql = sSql + " FROM PBILLMAST ,        DOCTOR  ,         PHARMACY, PBILLDETL    WHERE ( DOCTOR.DO_CODE = PBILLMAST.DO_CODE )  "
            ' bmc_Cancel is compared without nvl, so a bill whose cancel flag is null does not
            ' equal 'N' and is left out, unlike the searches that default the flag.
            sSql = sSql & " and        ( PBILLMAST.OU_CODE=PHARMACY.OU_CODE ) AND             pbillmast.bmc_Cancel = 'N'       "
            ' The hospital filter is applied, and each bill is matched to its lines on bmc_slno.
            sSql = sSql + " AND (pbillmast.mh_code = '" & SqlText(p_mhcode) & "') and pbillmast.bmc_slno = pbilldetl.bmc_slno "
            ' BindList adds one positional parameter per comma-separated serial and returns their
            ' placeholders for the IN list.
            sSql = sSql + " and PBILLDETL.BMC_SLNO in( " & BindList(cmd, bmcslno) & " ) "
            ' Rows are ordered by bill date and number; lines within one bill have no further
            ' ordering.
            sSql = sSql & " order by PBILLMAST.BMD_DATE, PBILLMAST.BM_NO  "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetMedicineReturnDetails(ByVal oucode As String, ByVal centercode As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Lists the return headers of one outlet and counter with a payment label, the patient
            ' name with its salutation, the user who entered each return and a gross total.
            sSql = " SELECT MRETMAST.OU_CODE, MRETMAST.MR_NO, MRETMAST.MRC_SLNO,  "
            sSql = sSql + "to_char(MRETMAST.MRD_DATE,'dd/MM/yyyy') MRD_DATE, MRETMAST.MRC_CACR, case "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='C'  then 'Cash' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='R'  then 'Credit' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql + "          else 'OP Credit' "
            sSql = sSql + "          end as cacr ,Salutation.SAC_ALIAS,MRETMAST.sa_code,"
            ' PTNAME joins the salutation alias, a space and the name in initial capitals;
            ' Oracle's || treats NULL as empty, so a missing alias leaves a leading space before
            ' the name.
            sSql = sSql + "MRETMAST.PT_NO, initcap(MRETMAST.HOC_PTNAME) HOC_PTNAME, Salutation.SAC_ALIAS || ' ' || initcap(MRETMAST.HOC_PTNAME) PTNAME,   "
            ' The total adds both sale-tax and both cess amounts, each defaulted to 0, to
            ' MRN_NETAMT: net 200 with 10 sale tax and the rest null gives 210. MRN_NETAMT itself
            ' has no nvl, so a null net makes the whole total null.
            sSql = sSql + "MRETMAST.MRN_NETAMT + nvl(MRN_SALETAXCH,0) + nvl(MRN_CESSCH    ,0) + nvl(MRN_SALETAXCR    ,0) + nvl(MRN_CESSCR    ,0) MRN_NETAMT  , "
            sSql = sSql + "MRETMAST.MRC_CANCEL , MRETMAST.MRC_RECVBY,initcap(users.usc_name)usc_name    "
            ' USERS is an inner join, so a return whose US_CODE has no user row is not listed; a
            ' missing salutation only blanks the alias.
            sSql = sSql + "FROM MRETMAST ,users,Salutation  where MRETMAST.us_code = users.us_code  and MRETMAST.sa_code=Salutation.sa_code(+)  "
            sSql = sSql + "and ou_code = '" & SqlText(oucode) & "' and MRETMAST.PC_CNTRCODE ='" & SqlText(centercode) & "' "
            ' Newest returns come first, then they are grouped by payment code and return number.
            sSql = sSql & "order by mretmast.mrd_date desc,mretmast.mrc_cacr, mretmast.mr_no "
            cmd.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function SearchLabRefund(ByVal Filter As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Same return-header columns as the outlet list, but with ' . ' between salutation and
            ' name and with a null cancel flag shown as 'N'.
            sSql = " SELECT MRETMAST.OU_CODE, MRETMAST.MR_NO, MRETMAST.MRC_SLNO,  "
            sSql = sSql + "to_char(MRETMAST.MRD_DATE,'dd/MM/yyyy') MRD_DATE, MRETMAST.MRC_CACR, case "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='C'  then 'Cash' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='R'  then 'Credit' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql + "          else 'OP Credit' "
            sSql = sSql + "          end as cacr ,Salutation.SAC_ALIAS,MRETMAST.sa_code,"
            sSql = sSql + "MRETMAST.PT_NO, initcap(MRETMAST.HOC_PTNAME) HOC_PTNAME, Salutation.SAC_ALIAS || ' . ' || initcap(MRETMAST.HOC_PTNAME) PTNAME,   "
            sSql = sSql + "MRETMAST.MRN_NETAMT + nvl(MRN_SALETAXCH,0) + nvl(MRN_CESSCH    ,0) + nvl(MRN_SALETAXCR    ,0) + nvl(MRN_CESSCR    ,0) MRN_NETAMT  , "
            sSql = sSql + "nvl(MRETMAST.MRC_CANCEL,'N') MRC_CANCEL , MRETMAST.MRC_RECVBY,initcap(users.usc_name)usc_name    "
            sSql = sSql + "FROM MRETMAST ,users,Salutation  where MRETMAST.us_code = users.us_code  and MRETMAST.sa_code=Salutation.sa_code(+)  "
            ' With no filter the result is capped at the 200 most recent returns: the inner query
            ' sorts by MRD_DATE descending before ROWNUM is applied, the Oracle way of taking the
            ' first rows of a sorted set.
            If Filter.Length <= 0 Then
                sSql = sSql & " And MRETMAST.MRC_SLNO IN (SELECT MRC_SLNO FROM (SELECT MRETMAST.MRC_SLNO FROM MRETMAST, users WHERE MRETMAST.us_code = users.us_code ORDER BY MRETMAST.MRD_DATE DESC) WHERE ROWNUM <= 200) "
            Else
                ' A non-empty Filter is appended verbatim, so it must begin with its own AND and
                ' end with a space, because the ORDER BY is concatenated straight after it; for
                ' example and MRETMAST.PT_NO='X' followed by a space.
                sSql = sSql & Filter
            End If
            sSql = sSql & "order by mretmast.mrd_date desc,mretmast.mrc_cacr, mretmast.mr_no "
            cmd.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetSearchMedicineReturnDetails(ByVal mrcslno As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = "  SELECT  /*+ rule */ MRETMAST.MRC_CACR ,   case "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='C'  then 'Cash' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='R'  then 'Credit' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql + "          when MRETMAST.MRC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql + "          else 'OP Credit' "
            ' PaymentType is the raw payment letter with 'C' substituted when it is null, while
            ' cacr carries the label.
            sSql = sSql + "          end as cacr ,nvl(MRETMAST.MRC_CACR,'C') PaymentType, "
            sSql = sSql + "          MRETMAST.PT_NO , NVL(pbillmast.SC_CODE,'')SC_CODE,NVL(pbillmast.INS_SLNO,'')INS_SLNO,     "
            sSql = sSql + "          NVL(mretmast.sa_code,'')sa_code,  "
            sSql = sSql + "          MRETMAST.HOC_PTNAME ,      "
            sSql = sSql + "             mretmast.MRC_RECVBY, "
            sSql = sSql + "          MRETMAST.CU_CODE,customer.CUC_NAME, MRETMAST.MRC_REMARKS,"
            sSql = sSql + "          MRETMAST.mrc_billtype  ,      "
            sSql = sSql + "          MRETMAST.MRN_DISPER ,       "
            sSql = sSql + "          NVL(MRETMAST.MRN_DISAMT,'0')MRN_DISAMT ,   "
            sSql = sSql + "          MRETMAST.OU_CODE ,      "
            sSql = sSql + "          MRETMAST.MR_NO ,     "
            sSql = sSql + "          MRETMAST.MRC_SLNO ,        "
            sSql = sSql + "          MRETMAST.PC_CNTRCODE ,    "
            ' MRD_DATE is given with a 12-hour time and no AM or PM marker, and MRDDATE gives the
            ' date alone.
            sSql = sSql + "          to_char(MRETMAST.MRD_DATE,'dd/MM/yyyy hh:mi:ss') MRD_DATE ,   "
            sSql = sSql + "          to_char(MRETMAST.MRD_DATE,'dd/MM/yyyy') MRDDATE ,   "
            sSql = sSql + "          NVL(MRETMAST.MRN_GRAMT,'0')MRN_GRAMT ,       "
            sSql = sSql + "          NVL(MRETMAST.MRN_NETAMT,'0')MRN_NETAMT ,     "
            sSql = sSql + "          MRETMAST.MRC_CANCEL ,        "
            sSql = sSql + "          MRETMAST.MRC_CLOSE ,       "
            sSql = sSql + "          MRETMAST.MRN_COLLECTED ,       "
            sSql = sSql + "          MRETMAST.MRN_BALANCE ,    "
            sSql = sSql + "          MRETMAST.MRN_ADJPAID ,       "
            sSql = sSql + "          MRETMAST.MRN_ADJRECV ,   "
            sSql = sSql + "          MRETMAST.MRN_OUTSTAND ,      "
            sSql = sSql + "          MRETMAST.MRC_PATIENT ,  "
            sSql = sSql + "          MRETMAST.US_CODE, "
            sSql = sSql + "          MRETMAST.MRC_FINYEAR,MRETMAST.MRC_RECVBY,MRETMAST.MRC_REMARKS, "
            sSql = sSql + "          MRETMAST.MRC_IPOP,MRETDETL.MRN_SALETAX,MRETDETL.MRN_CESS, "
            sSql = sSql + "          mretmast.mrd_candate,NVL(RPN_RTPTPAYABLE,0) RPN_RTPTPAYABLE, "
            sSql = sSql + "          NVL(RPN_RTTOTCOPAYMENT,0)RPN_RTTOTCOPAYMENT,NVL(BMN_RTCREDIT,0)BMN_RTCREDIT, "
            sSql = sSql + "          MRN_CASH,MRC_CHQNO,MRN_CHEQUE,TO_CHAR(MRD_CHQDATE,'DD/MM/YYYY') MRD_CHQDATE,MRC_ACCNO,MRC_NAME, "
            sSql = sSql + "          MRN_CARD,MRC_CARDNO,MRC_CARDNAME,TO_CHAR(MRD_EXPDATE,'DD/MM/YYYY') MRD_EXPDATE, "
            ' nonisured is computed per return as the line amounts minus their discounts over
            ' lines whose RPC_SCHEME is 'N' or null: lines of 100 with 10 discount and 50 with
            ' none give 140. A return with no such line gets null.
            sSql = sSql + "(select sum(MRN_AMOUNT) - sum(nvl(mrn_disamt,0)) from MRETDETL where nvl(RPC_SCHEME,'N')='N' and MRETDETL.MRc_slno=MRETMAST.MRc_slno) nonisured, "
            sSql = sSql + "          mrn_saletaxCH  , mrn_cessCH ,mrn_saletaxCR , mrn_cessCR    , "
            sSql = sSql + "          rpn_finalrtptpayable,mretmast.mh_code,MRC_MACHINE, MRC_OSUSER, MRC_MODULE ,MRETMAST.DO_CODE    , "
            sSql = sSql + "          TO_CHAR(MRD_RETDATE,'DD/MM/YYYY') MRD_RETDATE    , "
            sSql = sSql + "          MRC_RETUSCODE,MRC_REMARKS, "
            sSql = sSql + "          MRETDETL.MRN_QTY , "
            sSql = sSql + "          MRETDETL.MRN_LOOSE ,           "
            sSql = sSql + "          MRETDETL.PC_CNTRCODE , "
            sSql = sSql + "          MRETDETL.IT_CODE , "
            sSql = sSql + "          MRETDETL.ITC_DOCNO , "
            sSql = sSql + "          to_char(MRETDETL.ITD_DOCDT,'dd/MM/yyyy') ITD_DOCDT , "
            sSql = sSql + "          MRETDETL.ITC_DOCTYPE , "
            sSql = sSql + "          MRETDETL.ITN_PRATE , "
            sSql = sSql + "          MRETDETL.ITC_PURTYPE ,  "
            sSql = sSql + "          MRETDETL.ITN_MRP , "
            sSql = sSql + "          MRETDETL.ITC_MRPTYPE , "
            sSql = sSql + "          MRETDETL.ITN_STRIP , "
            sSql = sSql + "          MRETDETL.ITC_SLNO , "
            sSql = sSql + "          MRETDETL.MCC_STOCKABLE , "
            sSql = sSql + "          MRETDETL.MCC_BATCHRQD , "
            sSql = sSql + "          MRETDETL.ITC_BATCHNO , "
            sSql = sSql + "          to_char(MRETDETL.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE , "
            sSql = sSql + "          MRETDETL.MRN_QOH , "
            sSql = sSql + "          nvl(MRETDETL.MRN_AMOUNT,'0')MRN_AMOUNT , "
            sSql = sSql + "          MRETDETL.MRN_LQOH , "
            sSql = sSql + "          MRETDETL.MRC_CANCEL , "
            sSql = sSql + "          MRETDETL.SU_CODE , "
            sSql = sSql + "          MRETDETL.ITN_PACK , "
            sSql = sSql + "          MRETDETL.TX_CODE , "
            sSql = sSql + "          MRETDETL.TXN_SALPER , "
            sSql = sSql + "          MEDDESC.MC_CODE , "
            sSql = sSql + "          MRETDETL.BMC_SLNO , "
            sSql = sSql + "          MRETDETL.ITN_ACTMRP, MRETDETL.MRN_QTY, MRETDETL.MRN_LOOSE,"
            sSql = sSql + "          MRETDETL.do_code, "
            sSql = sSql + "          pbillmast.bm_no, "
            sSql = sSql + "          to_char(pbillmast.bmd_date, 'dd/MM/yyyy') bmd_date, "
            ' bm_entry, bdn_slno and originalmrp are constant zeros, giving the table those
            ' columns without reading them from any source.
            sSql = sSql + "          pbillmast.bmc_cacr,pbillmast.dmc_slno, MEDDESC.ITN_BREAKQTY, meddesc.itc_desc,0 bm_entry,0 bdn_slno,0 originalmrp, "
            sSql = sSql + "          mretdetl.MRN_DISAMT DISCOUNT,mretdetl.MRN_DISPER,nvl(rpc_scheme ,'N') rpc_scheme, "
            ' RPN_COPAYMENTPER is a constant 0.00 and IP_COPERBASEDON an empty string in this
            ' query.
            sSql = sSql + "          NVL(RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT,0.00 RPN_COPAYMENTPER,PDN_BARCODE ,mretdetl.ITN_ORIGINALMRP,''IP_COPERBASEDON , "
            sSql = sSql + "          NVL(MRETDETL.MRET_MARK,'N') MRET_MARK,  "
            sSql = sSql + "          nvl(MRETDETL.mrc_itc_breakable,'N')mrc_itc_breakable , nvl(MRETDETL.mrn_itn_breakqty,0)mrn_itn_breakqty, '' mrq_slno, "
            sSql = sSql + "          NVL(mrn_saletax,0)mrn_saletax  , NVL(mrn_cess,0) mrn_cess,    pbillmast.vsc_slno vsc_slno, pbillmast.ip_no ip_no,MRETDETL.mh_code,MRC_IPOPPACKAGE,MRC_IPOPPKCODE, "
            ' CGSTPER and SGSTPER are constant 0 here, while the IGST and cess percentages are
            ' read from the return line.
            sSql = sSql + "          MEDCATEGORY.MC_CODE ,MEDCATEGORY.MCC_ALIAS,nvl(salutation.SAC_DESC,'')SAC_DESC,pbillmast.HOC_PTNAME, TAX.TXC_DESC TaxDesc, MRETDETL.MRC_TAXONNET , 0 CGSTPER , 0 SGSTPER,nvl(MRETDETL.MRN_CESSPER,0) PBN_CESSPER, "
            sSql = sSql + "          '' PTC_EMAIL,pbillmast.BMC_MOBILENO PTC_MOBILE,nvl(MRETDETL.MRN_IGSTPER,0) BDN_IGSTPER "
            sSql = sSql + "          FROM MRETMAST  , MRETDETL, MEDDESC, pbillmast,customer, MEDCATEGORY,salutation,TAX     "
            ' The return serial is the only filter; the header-to-line join and the inner joins to
            ' MEDDESC and PBILLMAST mean a line whose item or bill row is missing is not returned.
            sSql = sSql + "          WHERE MRETMAST.MRC_SLNO = '" & SqlText(mrcslno) & "'  AND MRETMAST. MRC_SLNO=MRETDETL.MRC_SLNO and MRETMAST.cu_code= customer.cu_code(+) "
            sSql = sSql + "          AND MEDDESC.IT_CODE = MRETDETL.IT_CODE AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE(+) and  MRETDETL.bmc_slno = pbillmast.bmc_slno and MRETMAST.sa_code=salutation.sa_code(+)   "
            sSql = sSql + "          AND MRETDETL.TX_CODE=TAX.TX_CODE(+) "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetBillCancelStatus(ByVal bmcslno As String) As String

        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand

        Dim sQry As String = ""
        Dim data As String = "0"
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The count is '0' when the bill is not cancelled or does not exist, and '1' when it
            ' is flagged 'Y'; a null flag counts as not cancelled.
            sQry = " select count(bmc_slno) from pbillmast where bmc_slno ='" & SqlText(bmcslno) & "' and bmc_cancel ='Y' "
            cmd.CommandText = sQry
            data = cmd.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                  " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures are rethrown wrapped, so callers never read an error as '0'.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    
    Public Function DeleteMedicineReturn(ByVal _medretnDto As MedicineReturnDetlDto, ByVal _ListmedretnBilling As List(Of MedicineReturnDetlDto), Optional ByVal reason As String = "", Optional ByVal sInsSlno As String = "") As Boolean
        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim sSql As String = ""
        ' ClassDbFunctions is used here for GetDateString, which formats the DTO dates into the
        ' patterns that the to_date calls below expect.
        Dim Errorlog As New ClassDbFunctions
        Dim sErrorMessage As String = ""
        Dim objSetDAL As New SettingsDAL
        Dim objHospitalSettingsDto As New HospitalSettingsDto
        Dim objDataMart As New AppointmentDto
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Every read and write below shares this one transaction, so either the whole
            ' cancellation is stored at Commit or, after any exception, none of it is.
            trans = con.BeginTransaction
            cmd.Transaction = trans

            'Check For Stock Available
            For Each objItem As MedicineReturnDetlDto In _ListmedretnBilling
                With objItem
                    ' The stock check runs for every line before anything is changed; each line's
                    ' PHAMEDSTOCK row is found by item, ITC_DOCNO, ITC_DOCTYPE, ITC_SLNO and
                    ' outlet.
                    sSql = " Select ITN_QTY, ITN_LOOSE from  PHAMEDSTOCK WHERE IT_CODE = '" & SqlText(.IT_CODE) & "'  AND ITC_DOCNO ='" & SqlText(.ITC_DOCNO) & "'"
                    sSql = sSql & " AND ITC_DOCTYPE = '" & SqlText(.ITC_DOCTYPE) & "'  AND ITC_SLNO = '" & SqlText(.ITC_SLNO) & "' AND OU_CODE='" & SqlText(.OU_CODE) & "'"
                    cmd.CommandText = sSql
                    Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                        ' A line with no matching stock row never enters this loop body and so
                        ' passes the check.
                        While reader.Read()
                            'MRO or MRQ qty is greater than stock for pbillmaster 
                            If reader.GetDecimal(0) < .Qty Or reader.GetDecimal(1) < .LOOSE Then
                                ' The message 'Stock not available' carries an inner exception
                                ' whose message is 'Validation', letting callers tell a stock
                                ' shortfall from a database error once it is rethrown after
                                ' rollback. Stock of 5 against a line Qty of 6 stops the whole
                                ' cancellation.
                                Throw New Exception("Stock not available", New Exception("Validation"))
                            End If
                        End While
                    End Using
                End With
            Next


            With _medretnDto
                ' The header is only touched when the return serial is filled; MRC_CANCEL becomes
                ' 'Y' and MRD_CANDATE takes DRD_DATE, written with a 24-hour HH pattern to match
                ' hh24 in to_date.
                If _medretnDto.MRCSLNO <> "" Then
                    sSql = " UPDATE MRETMAST SET MRC_CANCEL = 'Y',"
                    sSql = sSql & "MRD_CANDATE = to_date('" & Errorlog.GetDateString(.DRD_DATE, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') "
                    sSql = sSql & "WHERE MRC_SLNO ='" & SqlText(.MRCSLNO) & "'  "
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End If

            End With

            With _medretnDto

                If _medretnDto.MRCSLNO <> "" Then

                    ' Each line is cancelled in MRETDETL and its quantities are handed back to the
                    ' bill line, in that order, for every DTO in the list.
                    For Each objItem As MedicineReturnDetlDto In _ListmedretnBilling
                        With objItem
                            ' Inside With objItem the keys, including MRCSLNO and BMCSLNO, come
                            ' from the line DTO, not from the header DTO.
                            sSql = " UPDATE MRETDETL SET MRC_CANCEL = 'Y' WHERE MRC_SLNO = '" & SqlText(.MRCSLNO) & "' AND IT_CODE = '" & SqlText(.IT_CODE) & "'  AND ITC_DOCNO ='" & SqlText(.ITC_DOCNO) & "'"
                            sSql = sSql & " AND ITC_DOCTYPE = '" & SqlText(.ITC_DOCTYPE) & "'  AND ITC_SLNO = '" & SqlText(.ITC_SLNO) & "' AND BMC_SLNO = '" & SqlText(.BMCSLNO) & "'   "
                            cmd.CommandText = sSql
                            cmd.ExecuteNonQuery()


                            ' Subtracting the line's Qty and LOOSE from the bill line's returned
                            ' totals makes those units returnable again: BDN_RETQTY 5 with Qty 2
                            ' becomes 3. The parentheses keep the SQL valid for a negative value,
                            ' since BDN_RETQTY--2 would start an Oracle comment.
                            sSql = " UPDATE PBILLDETL SET BDN_RETQTY =BDN_RETQTY-(" & .Qty & "), BDN_RETLOS =BDN_RETLOS-(" & .LOOSE & ") WHERE IT_CODE = '" & SqlText(.IT_CODE) & "'  "
                            sSql = sSql & " AND BMC_SLNO = '" & SqlText(.BMCSLNO) & "' AND ITC_DOCTYPE = '" & SqlText(.ITC_DOCTYPE) & "' AND ITC_SLNO = '" & SqlText(.ITC_SLNO) & "' AND ITC_DOCNO = '" & SqlText(.ITC_DOCNO) & "'  "
                            cmd.CommandText = sSql
                            cmd.ExecuteNonQuery()

                        End With
                    Next
                End If

                ' dtVisit holds the bill's visit row; its date is the day the credit-limit
                ' functions are evaluated for.
                Dim dtVisit As New DataTable
                ' creditAmt is later passed through Val, which reads the leading number and gives
                ' 0 for empty or non-numeric text: '250' gives 250, an empty string gives 0.
                Dim creditAmt As String = .creditAmt
                ' And binds tighter than Or, so this block runs for a credit ('R') return with a
                ' customer code, or for any return with an insurance serial, whatever its payment
                ' code.
                If .CuCode <> "" And .CACR = "R" Or sInsSlno <> "" Then
                    ' When only the insurance serial is known, the customer code is looked up
                    ' through PATINSURANCE and INSURANCEMASTER and stored in .CuCode for the calls
                    ' below; if that lookup finds no row, ExecuteScalar returns Nothing, ToString
                    ' throws, and the whole cancellation rolls back.
                    If sInsSlno <> "" And .CuCode = "" Then
                        sSql = " select cu_code from insurancemaster where in_code =(select in_code from patinsurance where ins_slno='" & SqlText(sInsSlno) & "') "
                        cmd.CommandText = sSql
                        .CuCode = cmd.ExecuteScalar.ToString.Trim
                    End If

                    ' The visit date is found through the bill's VSC_SLNO; the comparison with =
                    ' expects the subquery to return at most one row.
                    sSql = "Select Vsd_Date From Visitkey Where Vsc_Slno = (Select Vsc_Slno From pbillmast Where bmc_slno = '" & SqlText(.BMCSLNO) & "')"

                    cmd.CommandText = sSql
                    Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                        dtVisit.Load(reader)
                    End Using

                    ' With no visit row, both credit-limit steps are skipped and the cancellation
                    ' continues.
                    If dtVisit.Rows.Count > 0 Then
                        ' Fn_Getcustomercrlimit receives the customer, the visit date, the numeric
                        ' credit amount and the session's HoCode, and returns comma-separated text
                        ' of which only the first field is tested.
                        sSql = "Select Fn_Getcustomercrlimit('" & SqlText(.CuCode) & "',to_date( '" & Errorlog.GetDateString(CDate(dtVisit.Rows(0).Item("Vsd_Date")), "dd/MM/yyyy") & "','dd/mm/yyyy')," & Val(creditAmt) & ",'" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "') From Dual"
                        cmd.CommandText = sSql
                        Dim value As String() = cmd.ExecuteScalar.ToString.Split(",")
                        ' Only a first field of 'Y' leads to the update; any other answer leaves
                        ' the customer's limit as it is.
                        If value(0) = "Y" Then
                            ' Begin ... ;End; wraps the procedure call in an anonymous PL/SQL
                            ' block so ExecuteNonQuery can run it from plain command text; HoCode
                            ' sits in a different argument position than in the patient-level call
                            ' below.
                            sSql = "Begin Proc_Customercrlimit_Upd('" & SqlText(.CuCode) & "',to_date( '" & Errorlog.GetDateString(CDate(dtVisit.Rows(0).Item("Vsd_Date")), "dd/MM/yyyy") & "','dd/mm/yyyy')," & Val(creditAmt) & ",0,'" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "',1);End;"
                            cmd.CommandText = sSql
                            cmd.ExecuteNonQuery()
                        End If

                        ' The patient-level daily limit is checked only when the return has a
                        ' non-blank patient number, using the same visit date and amount as the
                        ' customer check.
                        If Trim(.ptno) <> "" Then
                            sSql = "Select Fn_Getptdailycrlimit('" & SqlText(.ptno) & "','" & SqlText(.CuCode) & "',to_date( '" & Errorlog.GetDateString(CDate(dtVisit.Rows(0).Item("Vsd_Date")), "dd/MM/yyyy") & "','dd/mm/yyyy')," & Val(creditAmt) & ",'" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "') From Dual"
                            cmd.CommandText = sSql
                            Dim ptValue As String() = cmd.ExecuteScalar.ToString.Split(",")
                            ' As with the customer limit, only a first field of 'Y' triggers
                            ' Proc_Ptdailycrlimit_Upd.
                            If ptValue(0) = "Y" Then
                                sSql = "Begin Proc_Ptdailycrlimit_Upd('" & SqlText(.ptno) & "','" & SqlText(.CuCode) & "',to_date( '" & Errorlog.GetDateString(CDate(dtVisit.Rows(0).Item("Vsd_Date")), "dd/MM/yyyy") & "','dd/mm/yyyy')," & Val(creditAmt) & ",0,1,'" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "');End;"
                                cmd.CommandText = sSql
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                    End If

                    'Credit Limt Update ...s.
                End If

                ' An APPLOG audit row is written on every successful call, including one with an
                ' empty return serial where no return rows were changed.
                sSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO ,  "
                sSql = sSql & "APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , "
                sSql = sSql & " PT_NO , US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE ,  "
                sSql = sSql & " APC_MACHINE , APC_OSUSER , APC_MODULEFROM )  "
                sSql = sSql & " VALUES "
                ' The row records module 'PH', the database time SYSDATE, the DTO's ITC_DOCNO as
                ' document number, DRD_DATE as document date, type 'MEDICINE RETURN', action 'C',
                ' and the payment code as both the before and the after value.
                sSql = sSql & "  (  'PH' , SYSDATE ,  '" & SqlText(.ITC_DOCNO) & "' , "
                sSql = sSql & " TO_DATE('" + Errorlog.GetDateString(.DRD_DATE, "dd/MM/yyyy") + "','dd/MM/yyyy'),"
                sSql = sSql & " 'MEDICINE RETURN' , "
                sSql = sSql & "  '" & SqlText(.CACR) & "' , 'C' ,  '" & SqlText(.CACR) & "' , '" & SqlText(.ptno) & "'  ,  "
                ' The same user code fills both US_CODE and CREATED_US_CODE; reason is an empty
                ' string unless the caller passes one.
                sSql = sSql & "  '" & SqlText(.uscode) & "'  , '" & SqlText(reason) & "' , '" & SqlText(.uscode) & "' , '" & SqlText(.mhcode) & "' , '" & SqlText(.machine) & "' , '" & SqlText(.osuser) & "' , "
                sSql = sSql & "   '" & SqlText(.modulefrom) & "' )  "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            End With

            ' Commit happens only after the stock check, cancellations, quantity reversals, credit
            ' updates and audit row have all succeeded.
            trans.Commit()
            con.Close()
            Return True

        Catch ex As Exception
            ' trans stays Nothing if the failure happens before BeginTransaction, such as when the
            ' connection cannot open, so Rollback is only attempted once a transaction exists.
            If trans IsNot Nothing Then trans.Rollback()
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                    " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Throw without an argument rethrows the same exception with its stack, so the caller
            ' sees the stock message or database error instead of a False result.
            Throw
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetMedicineReturnDetailsForPrint(ByVal mrcslno As String, Optional ByVal sLowerCase As String = "") As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' sLowerCase is reused to hold a SQL function name: 'Y' makes it initcap, anything
            ' else an empty string, which leaves the column wrapped in plain parentheses, still
            ' valid SQL.
            If sLowerCase = "Y" Then
                sLowerCase = "initcap"
            Else
                sLowerCase = ""
            End If
            ' Retndate and retDate are two text forms of the same return date, one with seconds
            ' and AM/PM, the other with the abbreviated month name.
            sSql = sSql & "select MRETMAST.MR_NO, to_char(MRETMAST.MRD_DATE,'dd/MM/yyyy') MRD_DATE,to_char(MRETMAST.MRD_DATE,'dd/mm/yyyy hh:mi:ss AM') Retndate, MRETMAST.MRC_CACR, mretmast.PT_NO,mretmast.mrc_ipop,MRETMAST.MRN_SALETAXCH, "
            sSql = sSql & "  TO_CHAR(MRETMAST.MRD_DATE,'dd-Mon-yyyy HH12:MI pm')retDate,NVL(MRETMAST.MRC_CANCEL,'N')MRC_CANCEL, "
            sSql = sSql & "        SAC_ALIAS,    mretmast.HOC_PTNAME,    mretdetl.DO_CODE,    MC_CODE,    " & sLowerCase & "(ITC_DESC) ITC_DESC , "
            sSql = sSql & "        mretdetl.ITC_BATCHNO,    to_char(mretdetl.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE,  "
            ' MRN_QTY is rebuilt as text: with no loose units it is the strip count, otherwise the
            ' count and loose units joined by a dot, so 3 strips and 4 loose give 3.4.
            sSql = sSql & "        decode(nvl(MRN_LOOSE,0),0,MRN_QTY, nvl(MRN_QTY,0)||'.'||MRN_LOOSE)   MRN_QTY, "
            sSql = sSql & "        nvl(MRN_LOOSE,'0')MRN_LOOSE,    mretdetl.ITC_MRPTYPE,    mretdetl.ITN_MRP, nvl(mretdetl.MRN_QTY,'0')detlqty,nvl(mretdetl.MRN_LOOSE,'0')detlLoose, "
            ' pack and box default to 1 when ITN_STRIP or ITN_PACK is null.
            sSql = sSql & "        nvl(mretdetl.ITN_STRIP,1) pack,    nvl(mretdetl.ITN_PACK,1) box,    mretdetl.MRN_AMOUNT, nvl(mretdetl.MRN_AMOUNT,'0')detlmrnamount,  "
            sSql = sSql & "        nvl(mretmast.MRN_DISAMT,'0')MRN_DISAMT,    PHC_BILLTIT ,     mretMAST.US_CODE,    PHC_RNDTYPE,     PHN_ROUND, "
            sSql = sSql & "        meddesc.un_code,   nvl(mretdetl.MRN_DISAMT,'0')detldiscamt,   nvl(mretdetl.MRN_DISPER,'0')MRN_DISPER,   mretmast.MRN_NETAMT, "
            sSql = sSql & "        mretmast.MRN_GRAMT,pbilldetl.BDN_QTY,pbilldetl.BDN_LOOSE,pbilldetl.BM_NO,to_char(pbilldetl.BMD_DATE,'dd/MM/yyyy') BMD_DATE, "
            sSql = sSql & " MRETDETL.MRN_QTY  RETQTY ,  MRETDETL.MRN_LOOSE retloose, "
            ' Customer code, doctor name and department come from scalar subqueries run per row
            ' through the bill serial of the matching bill line.
            sSql = sSql & "        pharmacy.PHC_NAME,(select cu_code from pbillmast where pbillmast.bmc_slno=pbilldetl.bmc_slno) cu_code, "
            sSql = sSql & "        (select DOC_NAME from pbillmast,doctor where pbillmast.do_code=doctor.do_code and pbillmast.bmc_slno=pbilldetl.bmc_slno)  "
            sSql = sSql + "        doc_name,"
            ' replace doubles each ampersand in the department text before initcap is applied, so
            ' Ear & Nose becomes Ear && Nose.
            sSql = sSql + "         (select  initcap ( replace ( department.DPC_DESC , '&' , '&&' ) )  from pbillmast,doctor,department,speciality  where "
            sSql = sSql + " pbillmast.do_code = doctor.do_code And pbillmast.bmc_slno = pbilldetl.bmc_slno And "
            sSql = sSql + "        department.DP_CODE =speciality.dp_code and doctor.SP_CODE =speciality.sp_code )  DPC_DESC, "
            sSql = sSql + "         (select  initcap ( replace ( department.DPC_ALIAS , '&' , '&&' ) )  from pbillmast,doctor,department,speciality  where "
            sSql = sSql + " pbillmast.do_code = doctor.do_code And pbillmast.bmc_slno = pbilldetl.bmc_slno And "
            sSql = sSql + "        department.DP_CODE =speciality.dp_code and doctor.SP_CODE =speciality.sp_code )  DPC_ALIAS, "
            ' nonisured sums the return's non-scheme line amounts less their discounts, but only
            ' when the bill carries an insurance serial; for other bills it is null.
            sSql = sSql + "    (  select sum(mretdetl.MRN_AMOUNT) - sum(nvl(mretdetl.mrn_disamt,0)) from  MRETMAST,mretdetl where nvl(mretdetl.RPC_SCHEME,'N')='N' and    "
            sSql = sSql & "     mretdetl.MRC_SLNO=MRETMAST.MRC_SLNO AND mretdetl.MRC_SLNO='" & SqlText(mrcslno) & "'  and pbillmast.ins_slno is not null) nonisured, "
            sSql = sSql & " meddesc.mf_code,nvl(RPN_RTPTPAYABLE,0) RPN_RTPTPAYABLE,nvl(RPN_FINALRTPTPAYABLE,0) RPN_FINALRTPTPAYABLE, "
            sSql = sSql & "        nvl(RPN_RTTOTCOPAYMENT,0) RPN_RTTOTCOPAYMENT, nvl(BMN_RTCREDIT,0) BMN_RTCREDIT, "
            sSql = sSql & "        mretmast.PC_CNTRCODE,bmc_loadd1,bmc_loadd2,bmc_ptcode,pbillmast.sc_code,ca_code, "
            sSql = sSql & "        nvl(mretdetl.txn_salper,0)txn_salper,nvl(mretdetl.mrn_saletax,0)mrn_saletax,nvl(mretdetl.mrn_cess,0)mrn_cess, "
            sSql = sSql & "        nvl(mretmast.mrn_saletaxch,0)mrn_saletaxch1,nvl(mretmast.mrn_cessch,0)mrn_cessch1,nvl(mretmast.mrn_saletaxcr,0)mrn_saletaxcr1,nvl(mretmast.mrn_cesscr,0)mrn_cesscr1,MRC_CHQNO,MRC_CARDNO,pbillmast.da_code,pbillmast.dc_code,MRN_CARD,MRN_CHEQUE,MRN_CASH, "
            ' Age shows years when set, else months, else days, else nothing, each with its unit
            ' letter and a slash, followed by the sex letter: 34 years and F give 34Y/F; 0 years,
            ' 5 months and M give 5M/M.
            sSql = sSql & "        (decode(nvl(BMN_YEARAGE,0),0,decode(nvl(BMN_MONTHAGE,0),0, decode(nvl(BMN_DAYAGE,0),0,'',to_char(BMN_DAYAGE)||'D/') ,to_char(BMN_MONTHAGE) ||'M/') ,to_char(BMN_YEARAGE) ||'Y/')|| "
            sSql = sSql & "        decode(pbillmast.ptc_sex,'M','M','F','F','') )Age,PHAPARAM.PHC_TINNUMBER, "
            sSql = sSql + "     pbillmast.bmc_slno,NVL(mretdetl.MRN_SGSTPER,'0')MRN_SGSTPER,NVL(mretdetl.MRN_CGSTPER,'0')MRN_CGSTPER, "
            sSql = sSql + "  NVL(mretdetl.MRN_SGSTAMT,'0')MRN_SGSTAMT,NVL(mretdetl.MRN_CGSTAMT,'0')MRN_CGSTAMT,NVL(mretdetl.MRC_TAXONNET,'N')MRC_TAXONNET, "
            sSql = sSql + "    NVL(mretmast.MRN_SGSTAMT,'0')MRN_SGSTAMT,NVL(mretmast.MRN_CGSTAMT,'0')MRN_CGSTAMT ,  "
            sSql = sSql + " NVL(MRETDETL.MRN_CGSTPER,0) MRN_CGSTPER , NVL(MRETDETL.MRN_CGSTAMT , 0) MRN_CGSTAMT , "
            ' The manufacturer alias gets the same optional initcap as the item description.
            sSql = sSql + " NVL(MRETDETL.MRN_SGSTPER , 0) MRN_SGSTPER , NVL(MRETDETL.MRN_SGSTAMT , 0) MRN_SGSTAMT," & sLowerCase & "(MEDMANUF.MFC_ALIAS) MFC_ALIAS, MEDDESC.ITC_HSNCODE,OUTLET.OUC_DESC,  "
            sSql = sSql + " USERS.USC_NAME,PHCOUNTER.PCC_DESC ,CUSTOMER.CUC_NAME,MRETMAST.MRC_REMARKS,BED.BDC_NO,NURSTATION.NSC_DESC,NVL(pbillmast.bmc_ipop,'OP') bmc_ipop,nvl(Mretdetl.itn_originalmrp,0) itn_originalmrp,  "
            sSql = sSql + " nvl(mretmast.MRN_IGSTAMT,0) MRN_IGSTAMT , nvl(mretmast.MRC_IGSTBILL,'N') MRC_IGSTBILL ,nvl(mretdetl.MRN_IGSTPER,0) MRN_IGSTPER , nvl(mretdetl.MRN_IGSTAMT,0) MRN_IGSTAMT,CUSTOMER.cuc_gstin,  "
            ' The generic name and category alias are looked up per row by scalar subqueries on
            ' the item's codes.
            sSql = sSql + " (select cmc_desc from medgencomb where  cm_code=meddesc.cm_code ) genericname,"
            sSql = sSql + " (select MCC_ALIAS from medcategory where  mc_code=meddesc.mc_code ) MCC_ALIAS,meddesc.IT_CODE "
            sSql = sSql & "        from mretmast,mretdetl,salutation, meddesc, pharmacy,pbilldetl,pbillmast,PHAPARAM ,MEDMANUF,OUTLET,USERS,PHCOUNTER ,CUSTOMER,BED,NURSTATION"
            ' These joins produce one row per return line. Salutation, pharmacy and PHAPARAM are
            ' inner joins, so a return lacking any of those rows prints nothing, while
            ' manufacturer, outlet, user, counter, customer, bed and nursing station are outer
            ' joins.
            sSql = sSql & "        where mretmast.MRC_SLNO = mretdetl.MRC_SLNO and "
            sSql = sSql & "        mretdetl.IT_CODE = meddesc.IT_CODE and "
            sSql = sSql & "        mretmast.SA_CODE = salutation.SA_CODE and "
            sSql = sSql & "        mretmast.OU_CODE = pharmacy.OU_CODE and "
            sSql = sSql & "        pbillmast.bmc_slno = mretdetl.bmc_slno and  "
            ' The bill line is matched on bill serial, item, ITC_DOCTYPE, ITC_SLNO and ITC_DOCNO,
            ' so the originally billed quantity and bill number sit beside each returned line.
            sSql = sSql & "        pbilldetl.bmc_slno = mretdetl.bmc_slno and "
            sSql = sSql & "        pbilldetl.IT_CODE= mretdetl.IT_CODE and "
            sSql = sSql & "        pbilldetl.ITC_DOCTYPE= mretdetl.ITC_DOCTYPE and "
            sSql = sSql & "        pbilldetl.ITC_SLNO = mretdetl.ITC_SLNO and "
            sSql = sSql & "        pbilldetl.ITC_DOCNO = mretdetl.ITC_DOCNO  and "
            sSql = sSql & "        mretmast.OU_CODE = PHAPARAM.OU_CODE and "
            sSql = sSql & "        MEDDESC.MF_CODE =MEDMANUF.MF_CODE(+) and"
            sSql = sSql & "        mretmast.OU_CODE=OUTLET.OU_CODE(+) AND "
            sSql = sSql & "        MRETMAST.US_CODE=USERS.US_CODE(+) AND "
            sSql = sSql & "        MRETMAST.PC_CNTRCODE=PHCOUNTER.PC_CNTRCODE(+) AND"
            sSql = sSql & "        MRETMAST.CU_CODE=CUSTOMER.CU_CODE(+) AND "
            sSql = sSql & "        pbillmast.Bd_code = bed.Bd_code (+) AND "
            sSql = sSql & "        BED.NS_CODE=NURSTATION.NS_CODE(+) AND "
            sSql = sSql & "        mretmast.MRC_SLNO = '" & SqlText(mrcslno) & "'  "
            cmd.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetPatientType(ByVal ptno As String, ByVal mhcode As String) As String
        Dim settings As New AppSettings
        ' As in the other status lookups, con is the command and cmd the connection here.
        Dim con As New OleDb.OleDbCommand
        Dim cmd As New OleDb.OleDbConnection
        Dim query As String = ""
        Dim data As String = ""
        Try
            con.Connection = cmd
            cmd.ConnectionString = settings.GetConnectionString
            cmd.Open()

            ' The patient's type description comes from PATTYPE through pt_code; the patient must
            ' belong to the given hospital, otherwise the result is Nothing.
            query = "select PATTYPE.PTC_DESC from patient, PATTYPE  where  patient.pt_code=PATTYPE.pt_code "
            query = query & "    and pt_no='" & SqlText(ptno) & "' and patient.PTC_MHCODE='" & SqlText(mhcode) & "' "

            con.CommandText = query
            data = con.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function
    Public Function GetPendingMedicineReturnDetails(ByVal mrqslno As String, ByVal p_mhcode As String, ByVal p_oucode As String, Optional ByVal hidBillFromOtherOutlet As String = "") As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' DISTINCT collapses identical rows that the many joins can produce for the same
            ' request line.
            sSql = " SELECT distinct MRETREQMAST.OU_CODE,    "
            sSql = sSql & "MRETREQMAST.MRQ_SLNO,    "
            sSql = sSql & "MRETREQMAST.MRQ_NO,    "
            sSql = sSql & "to_char(MRETREQMAST.MRD_DATE,'dd/MM/yyyy hh:mi:ss AM') MRD_DATE,    "
            sSql = sSql & "MRETREQMAST.MRC_CACR,    case "
            sSql = sSql & " when MRETREQMAST.MRC_CACR  ='C'  then 'Cash' "
            sSql = sSql & " when MRETREQMAST.MRC_CACR  ='R'  then 'Credit' "
            sSql = sSql & " when MRETREQMAST.MRC_CACR  ='I'  then 'Inpatient' "
            sSql = sSql & " when MRETREQMAST.MRC_CACR  ='M'  then 'Complimentary'              "
            sSql = sSql & " else 'OP Credit' "
            sSql = sSql & " end as cacr ,"
            sSql = sSql & "MRETREQMAST.PT_NO,    "
            sSql = sSql & "MRETREQMAST.IP_NO,    "
            sSql = sSql & "MRETREQMAST.BD_CODE,    "
            sSql = sSql & "MRETREQMAST.DO_CODE,    "
            sSql = sSql & "MRETREQMAST.MRN_NETAMT,    "
            sSql = sSql & "MRETREQMAST.MRC_CANCEL,    "
            sSql = sSql & "MRETREQMAST.MRC_CLOSE,    "
            sSql = sSql & "MRETREQMAST.MRC_SLNO,    "
            sSql = sSql & "MRETREQMAST.US_CODE,    "
            sSql = sSql & "MRETREQMAST.MRC_FINYEAR,    "
            sSql = sSql & "MRETREQMAST.MRD_CANDATE,    "
            sSql = sSql & "MRETREQMAST.MRC_REQBY, "
            ' Admission details come from IPADMISS through an outer join on both IP and patient
            ' numbers, so requests without a matching admission still appear with null admission
            ' columns.
            sSql = sSql & "ipadmiss.ip_no , "
            sSql = sSql & "ipadmiss.bd_code , "
            sSql = sSql & "ipadmiss.ptc_ptname, "
            sSql = sSql & "MRETREQDETL.MRN_QTY , "
            sSql = sSql & "MRETREQDETL.MRN_LOOSE ,           "
            sSql = sSql & "MRETREQDETL.OU_CODE ,  "
            sSql = sSql & "MRETREQDETL.MRQ_NO , "
            sSql = sSql & "MRETREQDETL.MRQ_SLNO , "
            sSql = sSql & "MRETREQDETL.IT_CODE , "
            sSql = sSql & "MRETREQDETL.ITC_DOCNO , "
            sSql = sSql & "TO_CHAR(MRETREQDETL.ITD_DOCDT,'DD/MM/YYYY') ITD_DOCDT , "
            sSql = sSql & "MRETREQDETL.ITC_DOCTYPE , "
            sSql = sSql & "MRETREQDETL.ITN_PRATE , "
            sSql = sSql & "MRETREQDETL.ITC_PURTYPE ,  "
            sSql = sSql & "MRETREQDETL.ITN_MRP , "
            sSql = sSql & "MRETREQDETL.ITC_MRPTYPE , "
            sSql = sSql & "MRETREQDETL.ITN_STRIP , "
            sSql = sSql & "MRETREQDETL.ITC_SLNO , "
            sSql = sSql & "MRETREQDETL.ITC_BATCHNO , "
            sSql = sSql & "TO_CHAR(MRETREQDETL.ITD_EXPDATE,'DD/MM/YYYY') ITD_EXPDATE , "
            sSql = sSql & "MRETREQDETL.MRN_AMOUNT , "
            sSql = sSql & "MRETREQDETL.MRC_CANCEL , "
            sSql = sSql & "MRETREQDETL.ITN_PACK , "
            sSql = sSql & "MRETREQDETL.TX_CODE , "
            sSql = sSql & "MRETREQDETL.TXN_SALPER , "
            sSql = sSql & "MEDDESC.MC_CODE , "
            sSql = sSql & "MRETREQDETL.BMC_SLNO , "
            sSql = sSql & "MRETREQDETL.do_code, "
            sSql = sSql & "MRETREQDETL.MRN_QOH,Mretreqmast.Mrc_Remark, "
            sSql = sSql & "MRETREQDETL.MRN_LQOH,nvl(pbilldetl.BMN_DISAMT,'0') detldiscamt, "
            sSql = sSql & "nvl(pbilldetl.BMN_DISPER,'0') disper, "
            sSql = sSql & "nvl(pbilldetl.RPN_COPAYMENTPER,'0')RPN_COPAYMENTPER, "
            sSql = sSql & "pbillmast.bm_no, "
            sSql = sSql & "pbillmast.bmd_date, pbillmast.dmc_slno, "
            ' bm_entry and bdn_slno are constant zeros, and '0' Qty, '0' Loose, '' mrno and ''
            ' mrcslno further down are constant columns, giving the table slots the query does not
            ' fill.
            sSql = sSql & "pbillmast.bmc_cacr, MEDDESC.ITN_BREAKQTY, meddesc.itc_desc,0 bm_entry,0 bdn_slno,PBILLDETL.PC_CNTRCODE , "
            sSql = sSql & "PBILLdetl.PDN_BARCODE, MEDCATEGORY.MCC_STOCKABLE, MEDCATEGORY.MCC_BATCHRQD ,  "
            sSql = sSql & "pbillmast.VSC_SLNO VSC_SLNO,pbillmast.BMC_IPOP,PBILLDETL.RPC_SCHEME, "
            sSql = sSql & "PBILLMAST.IP_NO IP_NO,MEDCATEGORY.MC_CODE ,MEDCATEGORY.MCC_ALIAS ,PBILLDETL.BMN_DISAMT DISCOUNT,PBILLDETL.ITN_ORIGINALMRP,PBILLDETL.ITN_ACTMRP, "
            sSql = sSql & "PBILLDETL.RPN_COPAYMENT,PBILLDETL.PBC_ITC_BREAKABLE , BMN_MRETAMT,pbillmast.BMC_CHQNO,pbillmast.BMN_CHEQUE,"
            sSql = sSql & "to_char(pbillmast.BMD_CHQDATE,'dd/MM/yyyy') BMD_CHQDATE, "
            sSql = sSql & "pbillmast.BMC_ACCNO, pbillmast.BMC_NAME, pbillmast.BMN_CARD, BMC_CARDNO, BMC_CARDNAME, "
            sSql = sSql & "pbillDETL.pbc_ipoppkcode, nvl(pbillDETL.pbc_ipoppakage,'N') pbc_ipoppakage,pbilldetl.BDN_REFUNDOP,"
            sSql = sSql & "nvl(pbillmast.BMN_SALETAXCR,'0')BMN_SALETAXCR1 ,nvl(pbillmast.BMN_CESSCR,'0')BMN_CESSCR1 , nvl(pbillmast.BMN_SALETAXCH,'0')BMN_SALETAXCH1 ,nvl(pbillmast.BMN_CESSCH,'0')BMN_CESSCH1,pbillmast.BMC_OSUSER,   "
            sSql = sSql & "pbillmast.BMC_MODULE,pbillmast.BMC_MACHINE ,nvl(PBILLdetl.BMN_CESS,'0')BMN_CESS,nvl(pbilldetl.BMN_SALETAX,'0')BMN_SALETAX, '0' Qty,'0' Loose,'' mrno,'' mrcslno, "
            sSql = sSql & " nvl(pbillmast.BMN_MRETAMT,'0')BMN_MRETAMT,pbillmast.BMN_OUTCOLL,pbillmast.INS_SLNO,pbillmast.SC_CODE,PBILLDETL.SU_CODE, "
            sSql = sSql & " NVL(pbillmast.CU_CODE,'')CU_CODE,pbilldetl.pbc_ipoppkcode, nvl(pbilldetl.pbc_ipoppakage,'N') pbc_ipoppakage,pbilldetl.BDN_REFUNDOP,  "
            ' CUC_NAME is fetched by a scalar subquery per row.
            sSql = sSql & " (select NVL(CUSTOMER.CUC_NAME,'')CUC_NAME  from CUSTOMER where pbillmast.cu_code=CUSTOMER.cu_code(+))CUC_NAME, TAX.TXC_DESC TaxDesc, PBILLDETL.BDC_TAXONNET ,   NVL(PBILLDETL.BDN_CGSTPER , 0) BDN_CGSTPER , NVL( PBILLDETL.BDN_SGSTPER , 0 ) BDN_SGSTPER,nvl(PBILLDETL.PBN_CESSPER,0) PBN_CESSPER,   "
            sSql = sSql & " nvl(PBILLDETL.BDN_IGSTPER,0) BDN_IGSTPER "
            sSql = sSql & "FROM MRETREQMAST,ipadmiss ,MRETREQDETL,MEDDESC, pbillmast,medcategory,PBILLdetl, TAX  "
            sSql = sSql & "where  MRETREQMAST.MRQ_SLNO = MRETREQDETL.MRQ_SLNO and mretreqmast.ip_no = ipadmiss.ip_no(+) and mretreqmast.pt_no=ipadmiss.pt_no(+) "
            sSql = sSql & "and   ( MEDDESC.IT_CODE = MRETREQDETL.IT_CODE ) and  MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE(+) and           "
            ' Each request line is tied to its bill header and the header to its lines; the
            ' conditions that follow narrow those lines to the matching one.
            sSql = sSql & "( MRETREQDETL.bmc_slno = pbillmast.bmc_slno) and pbillmast.bmc_slno=PBILLDETL.bmc_slno AND "
            ' The request serial is the only caller-chosen key besides the hospital and the
            ' optional outlet.
            sSql = sSql & "( ( MRETREQDETL.MRQ_SLNO = '" & SqlText(mrqslno) & "'  ) )   "
            ' Item code and batch number have no (+), so a request line appears only when its bill
            ' has a line with the same item and batch; the (+) on document number, date, type and
            ' serial do not keep unmatched request lines.
            sSql = sSql & "And Mretreqdetl.It_Code = Pbilldetl.It_Code "
            sSql = sSql & "AND ( MRETREQDETL.ITC_DOCNO   = PBILLDETL.ITC_DOCNO(+)) "
            sSql = sSql & "AND ( MRETREQDETL.ITD_DOCDT   = PBILLDETL.ITD_DOCDT(+)) "
            sSql = sSql & "AND ( MRETREQDETL.ITC_DOCTYPE   = PBILLDETL.ITC_DOCTYPE(+)) "
            sSql = sSql & "AND ( MRETREQDETL.ITC_SLNO   = PBILLDETL.ITC_SLNO(+)) "
            sSql = sSql & "AND ( MRETREQDETL.ITC_BATCHNO   = PBILLDETL.ITC_BATCHNO) "
            sSql = sSql & "AND ( MRETREQDETL.TX_CODE    = TAX.TX_CODE(+)) "
            ' The bill must belong to the given hospital.
            sSql = sSql & "AND (pbillmast.mh_code = '" & SqlText(p_mhcode) & "')  "
            ' With the flag set to Y the bill must also come from p_oucode; any other value
            ' accepts bills from every outlet of the hospital.
            If hidBillFromOtherOutlet = "Y" Then
                sSql = sSql & " AND (pbillmast.ou_code = '" & SqlText(p_oucode) & "') "
            End If
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetMedicineReturnSplitBillTax(ByVal MrSlno As String, ByVal itCode As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Returns the tax and discount figures of a return's lines for one item; a return
            ' holding that item in several batches gives several rows.
            sSql = "select mretdetl.MRN_SALETAX,mretdetl.MRN_CESS,"
            sSql = sSql + "NVL(mretdetl.MRN_SGSTPER,'0')MRN_SGSTPER,NVL(mretdetl.MRN_CGSTPER,'0')MRN_CGSTPER,nvl(MRN_DISPER,'0')MRN_DISPER, "
            ' MRC_TAXONNET defaults to '0' here, whereas the other queries default the same kind
            ' of flag to 'N'.
            sSql = sSql + "NVL(mretdetl.MRN_SGSTAMT,'0')MRN_SGSTAMT,NVL(mretdetl.MRN_CGSTAMT,'0')MRN_CGSTAMT,NVL(mretdetl.MRC_TAXONNET,'0')MRC_TAXONNET "
            sSql = sSql & " from mretdetl where MRC_SLNO='" & SqlText(MrSlno) & "' and mretdetl.IT_CODE='" & SqlText(itCode) & "'"
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetMedicineReturnSplitBill(ByVal MrSlno As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The argument is matched against PBILLMAST.BMC_SLNO further down, so this lists the
            ' still-returnable lines of one bill.
            sSql = " select pbillmast.BM_NO,pbillmast.BMD_DATE,pbillmast.BMC_CACR,pbillmast.PT_NO,sac_alias,"
            sSql = sSql & "pbillmast.HOC_PTNAME,patient.PTD_DOB,patinsurance.INS_POLICYNO, MCC_BATCHRQD,mc_code , "
            sSql = sSql & "initcap(itc_desc) itc_desc,pbilldetl.ITC_BATCHNO,to_char(pbilldetl.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE,BDN_QTY, BDN_LOOSE,"
            ' BAL_QTY is text: with no loose balance it is the remaining strips, otherwise
            ' remaining strips and loose joined by a dot, so 10 billed, 2 returned, 3 loose and 1
            ' loose returned give 8.2.
            sSql = sSql & "BDN_RETQTY, decode(nvl(BDN_LOOSE,0) - nvl(BDN_RETLOS,0),0, nvl(BDN_QTY,0) - nvl(BDN_RETQTY,0), TO_NUMBER(nvl(BDN_QTY,0)  - nvl(BDN_RETQTY,0))  ||'.'||TO_NUMBER(nvl(BDN_LOOSE,0) - nvl(BDN_RETLOS,0))) BAL_QTY, "
            sSql = sSql & "BDN_RETLOS, pbilldetl.ITC_MRPTYPE,pbilldetl.ITN_MRP,PBILLDETL.ITN_STRIP,PBILLDETL.PBC_ITC_BREAKABLE,PBILLDETL.PBN_ITN_BREAKQTY,nvl(pbilldetl.BMN_DISAMT,'0') detdisamt,pbillmast.BMN_GRAMT,"
            ' pack and box replace null or zero with 1, so neither column comes back as 0 or null.
            sSql = sSql & "DECODE(nvl(pbilldetl.ITN_STRIP,0), 0,1,pbilldetl.ITN_STRIP) pack,"
            sSql = sSql & "DECODE(nvl(pbilldetl.ITN_PACK,0), 0,1,pbilldetl.ITN_PACK) box,"
            sSql = sSql & "pbilldetl.BDN_AMOUNT,pbillmast.BMN_DISAMT,PHC_BILLTIT , PBILLMAST.DO_CODE ,"
            sSql = sSql & "PBILLMAST.BD_CODE , PBILLMAST.US_CODE,PHC_RNDTYPE, PHN_ROUND,itn_breakqty, PBILLMAST.BMN_DISPER ,"
            ' Bed number and nursing-station code are filled only for bills with an IP_NO; a bill
            ' without one gets empty values even if a bed row matched.
            sSql = sSql & "decode(nvl(pbillmast.ip_no,'N'),'N','',bed.bdc_no) bdc_no,"
            sSql = sSql & "decode(nvl(pbillmast.ip_no,'N'),'N','',bed.NS_CODE) NS_CODE,"
            sSql = sSql & "pbillmast.ip_no,PHCOUNTER.PCC_DESC,meddesc.UN_CODE,pbilldetl.BMN_DISAMT,"
            sSql = sSql & "pbilldetl.BMN_DISPER,pbillmast.BMN_MRETAMT,pbillmast.BMN_GRAMT,"
            sSql = sSql & "pbilldetl.RPN_COPAYMENTPER, pbilldetl.RPN_COPAYMENT,pbilldetl.RPC_SCHEME,pbillmast.RPN_TOTCOPAYMENT,"
            sSql = sSql & "pbillmast.RPN_PTPAYABLE,pbillmast.BMN_ADVAMOUNT,pbillmast.BMN_NETAMT,pbillmast.cu_code,DOC_NAME,pharmacy.PHC_NAME,"
            sSql = sSql & "pbillmast.ins_slno,patinsurance.in_code,pbillmast.bmn_credit,patinsurance.po_code, "
            ' Age builds the same year, month or day text with the sex letter, but gives a single
            ' space instead of nothing when all three parts are zero.
            sSql = sSql & "BMN_BILLTOCKEN,(decode(nvl(BMN_YEARAGE,0),0,decode(nvl(BMN_MONTHAGE,0),0, decode(nvl(BMN_DAYAGE,0),0,' ',to_char(BMN_DAYAGE)||'D/') ,to_char(BMN_MONTHAGE) ||'M/') ,to_char(BMN_YEARAGE) ||'Y/')||"
            sSql = sSql & "decode(pbillmast.ptc_sex,'M','M','F','F','') )Age,MC_CODE ,mf_code,pbillmast.PC_CNTRCODE,''dosages,pbilldetl.it_code,pbilldetl.BMN_SALETAX,pbilldetl.BMN_CESS,nvl(pbilldetl.TXN_SALPER,'0')TXN_SALPER,nvl(pbilldetl.BMN_SALETAX,0)BMN_SALETAX,nvl(pbilldetl.BMN_CESS,0)BMN_CESS, "
            sSql = sSql + "  nvl(PBILLDETL.BDN_CGSTPER,'0')BDN_CGSTPER , "
            sSql = sSql + "  nvl(PBILLDETL.BDN_CGSTAMT,'0')BDN_CGSTAMT , "
            sSql = sSql + "  nvl(PBILLDETL.BDN_SGSTPER,'0')BDN_SGSTPER , "
            sSql = sSql + "  nvl(PBILLDETL.BDN_SGSTAMT,'0')BDN_SGSTAMT , "
            sSql = sSql + "  nvl(PBILLDETL.BDC_TAXONNET,'0')BDC_TAXONNET , "
            sSql = sSql + "  nvl(PBILLMAST.BMN_SGSTAMT,'0')TOT_SGSTAMT , "
            sSql = sSql + "  nvl(PBILLMAST.BMN_CGSTAMT,'0')TOT_CGSTAMT  "
            ' Patient, salutation, doctor and counter are inner joins, so a bill missing any of
            ' those rows returns nothing; bed and insurance are outer joins.
            sSql = sSql & " from pbillmast, pharmacy, pbilldetl, meddesc, salutation, bed, PHCOUNTER, doctor, patinsurance, patient "
            sSql = sSql & " where pbillmast.bmc_slno=pbilldetl.bmc_slno and pbillmast.pt_no = patient.pt_no and"
            sSql = sSql & " pbillmast.ou_code=pharmacy.ou_code and pbillmast.sa_code=salutation.sa_code and"
            sSql = sSql & " pbilldetl.it_code = meddesc.it_code and bed.bd_code(+) = PBILLMAST.BD_CODE and"
            ' Only lines with something left to return are listed: strips or loose units not yet
            ' returned.
            sSql = sSql & " pbillmast.do_code=doctor.do_code and (NVL(BDN_QTY,0) - NVL(BDN_RETQTY ,0) <> 0 OR"
            sSql = sSql & " NVL(BDN_LOOSE,0) -  NVL(BDN_RETLOS,0) <> 0) AND  pbillmast.bmc_slno = '" & SqlText(MrSlno) & "'"
            sSql = sSql & " and PHCOUNTER.PC_CNTRCODE = pbillmast.PC_CNTRCODE and patinsurance.pt_no(+) = pbillmast.pt_no "
            sSql = sSql & " and pbillmast.ins_slno = patinsurance.ins_slno(+) "
            ' Lines keep their billing order, then expiry and batch.
            sSql = sSql & " order by BDN_SLNO,pbilldetl.ITD_EXPDATE,pbilldetl.ITC_BATCHNO"
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetCashCollectedStatusForRefund(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()


            con.Open()
            cmd.Connection = con

            ' BindList yields one positional parameter per comma-separated bill serial while
            ' hospital and outlet are inlined, so the result lists the cancel flag, outstanding
            ' collection and net amount of every listed bill at that outlet, with a null cancel
            ' flag shown as 'N'.
            sSql = " SELECT nvl(BMC_CANCEL,'N')BMC_CANCEL , BMN_OUTCOLL ,BMN_NETAMT FROM pbillmast WHERE BMC_SLNO in (" & BindList(cmd, bmcslno) & ")  and " & _
                                " MH_CODE = '" & SqlText(mhcode) & "' and " & _
                                " OU_CODE = '" & SqlText(oucode) & "'  "

            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function GetPrintCount(ByVal bmcslno As String) As Integer
        Dim settings As New AppSettings
        ' In this method con holds the command and cmd the connection.
        Dim con As New OleDb.OleDbCommand
        Dim cmd As New OleDb.OleDbConnection
        Dim sQry As String = ""
        Dim data As String
        ' data is a String, so 0 is stored as '0' and converted back to Integer on return.
        data = 0
        Try
            con.Connection = cmd
            cmd.ConnectionString = settings.GetConnectionString
            cmd.Open()
            ' NVL makes a return with no recorded print count read as 1; the argument is a return
            ' serial matched against MRC_SLNO.
            sQry = "select NVL(MRN_PRINTCOPY,1) BMN_PRINTCOPY from MRETMAST where MRC_SLNO='" & SqlText(bmcslno) & "'  "
            con.CommandText = sQry


            con.CommandText = sQry
            ' A missing return gives Nothing, which converts to 0 on the way out as Integer; a
            ' stored 3 comes back as 3.
            data = con.ExecuteScalar
            Return data
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                  " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures also return 0, the same value as a missing return.
            Return 0
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function
    Public Function UpdateBillForPrint(ByVal bmcslno As String, ByVal printcount As Integer) As Boolean
        Dim settings As New AppSettings
        Dim trans As OleDb.OleDbTransaction
        Dim con1 As New OleDb.OleDbConnection
        Dim comd As New OleDb.OleDbCommand

        Dim sQry As String = ""

        Try

            con1.ConnectionString = settings.GetConnectionString()
            con1.Open()
            comd.Connection = con1
            ' The single update runs in its own transaction, committed straight after it.
            trans = con1.BeginTransaction
            comd.Transaction = trans
            ' printcount is an Integer, so it is inlined as digits; only the serial needs SqlText.
            sQry = "     update MRETMAST set MRN_PRINTCOPY =  " & printcount & "  where MRC_SLNO = '" & SqlText(bmcslno) & "' "
            comd.CommandText = sQry
            comd.ExecuteNonQuery()
            trans.Commit()
            ' True is returned whether or not a row matched, since the affected-row count from
            ' ExecuteNonQuery is not examined.
            Return True
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are logged and reported as False.
            Return False
        Finally
            comd.Dispose()
            con1.Dispose()
        End Try
    End Function
    Public Function GetMultiHospitalDetails(ByVal mhcode As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim sOrderBy As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Returns the same four hospital tax flags that GetPhaparamDetails joins in, with the
            ' same defaults: 'N' for the flags and a single space for MHC_GSTIN.
            sSql = "select nvl(Multihospital.MHC_TAXONNET,'N')MHC_TAXONNET, "
            sSql = sSql & "nvl(Multihospital.MHC_PHTAXCALCINPATIENTMODE,'N')MHC_PHTAXCALCINPATIENTMODE, "
            sSql = sSql & "nvl(Multihospital.MHC_GSTIN,' ')MHC_GSTIN, "
            sSql = sSql & "nvl(Multihospital.MHC_GST,'N')MHC_GST "
            sSql = sSql & "from Multihospital where   "
            sSql = sSql & "MH_CODE='" & SqlText(mhcode) & "' "
            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            ' An unknown hospital code gives an empty table.
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetGSTDetails(Optional ByVal bmcslno As String = "", Optional ByVal itCode As String = "", Optional ByVal docNo As String = "", Optional ByVal doctype As String = "", Optional ByVal itcslno As String = "", Optional ByVal batchNo As String = "") As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim sOrderBy As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Tax percentages and amounts of one bill line, with nulls defaulted to 0 or 'N'.
            sSql = " SELECT nvl(BDN_SGSTPER,0)BDN_SGSTPER,nvl(BDN_CGSTPER,0)BDN_CGSTPER,NVL(BDN_SGSTAMT,'0')BDN_SGSTAMT,NVL(BDN_CGSTAMT,'0')BDN_CGSTAMT,NVL(BDC_TAXONNET,'N')BDC_TAXONNET,NVL(BMN_SALETAX,'0')BMN_SALETAX "
            sSql = sSql & "  FROM PBILLDETL "
            ' All six conditions are added even when an argument is left at its default; Oracle
            ' treats '' as NULL and a comparison with NULL is never true, so any omitted argument
            ' makes the result empty.
            sSql = sSql & " WHERE BMC_SLNO = '" & SqlText(bmcslno) & "' "
            sSql = sSql & " AND  IT_CODE = '" & SqlText(itCode) & "' "
            sSql = sSql & " AND  ITC_DOCNO = '" & SqlText(docNo) & "' "
            sSql = sSql & " AND  ITC_DOCTYPE = '" & SqlText(doctype) & "' "
            sSql = sSql & " AND  ITC_SLNO = '" & SqlText(itcslno) & "' "
            sSql = sSql & " AND  ITC_BATCHNO = '" & SqlText(batchNo) & "' "

            cmd.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetMedicineReturnBalanceDetails(ByVal sBmcSlno As String, Optional ByVal mrcslno As String = "", Optional ByVal sLowerCase As String = "") As DataTable
        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Try
            ' The SQL is built before the connection is opened further down, so only the database
            ' work happens while the connection is open.
            Dim sSql As String
            Dim dt As DataTable
            Dim reader As OleDb.OleDbDataReader
            ' As in the print query, 'Y' makes sLowerCase the name initcap and anything else wraps
            ' the columns in plain parentheses.
            If sLowerCase = "Y" Then
                sLowerCase = "initcap"
            Else
                sLowerCase = ""
            End If
            ' The result has one row per bill line of sBmcSlno that still has something to return,
            ' outer-joined to the lines of the return mrcslno when one is given.
            sSql = "SELECT meddesc.mc_code, "
            sSql = sSql & "  mretdetl.mrc_slno, "
            sSql = sSql & "  pbilldetl.it_code, "
            sSql = sSql & "  pbilldetl.itc_batchno, "
            sSql = sSql & "  NVL(pbilldetl.bdn_qty,'0') bdn_qty, "
            sSql = sSql & "  NVL(pbilldetl.bdn_loose,'0') bdn_loose, "
            sSql = sSql & "  NVL(pbilldetl.itn_mrp,'0') itn_mrp, "
            sSql = sSql & "  pbilldetl.itn_actmrp, "
            sSql = sSql & "  pbilldetl.ou_code, "
            sSql = sSql & "  pbilldetl.bm_no, "
            sSql = sSql & "  pbilldetl.bmc_slno, "
            sSql = sSql & "  TO_CHAR(pbilldetl.itd_expdate,'dd/mm/yyyy') itd_expdate, "
            sSql = sSql & "  TO_CHAR(pbilldetl.bmd_date,'dd/mm/yyyy') bmd_date, "
            sSql = sSql & "  pbilldetl.itn_prate, "
            sSql = sSql & "  pbilldetl.itn_strip, "
            sSql = sSql & "  pbillmast.bmc_cancel, "
            sSql = sSql & "  pbilldetl.itc_slno, "
            sSql = sSql & "  pbilldetl.su_code, "
            sSql = sSql & "  pbilldetl.itn_pack, "
            sSql = sSql & "  pbilldetl.tx_code, "
            sSql = sSql & "  meddesc.itc_breakable, "
            sSql = sSql & "  meddesc.itn_breakqty, "
            sSql = sSql & "  pbilldetl.mcc_stockable, "
            sSql = sSql & "  pbilldetl.txn_salper, "
            sSql = sSql & "  pbilldetl.bdn_amount, "
            sSql = sSql & "  pbilldetl.bdn_qoh, "
            sSql = sSql & "  pbilldetl.bdn_lqoh, "
            sSql = sSql & "  pbilldetl.bdn_retqty, "
            sSql = sSql & "  pbilldetl.bdn_retlos, "
            sSql = sSql & "  pbilldetl.bdn_slno, "
            ' qty subtracts BDN_RETQTY only while the MRC_CANCEL flag of the joined row is unset
            ' or 'N': 10 billed with 4 returned gives 6, but with the return cancelled qty shows
            ' all 10. BDN_RETQTY is the bill line's running total, not only this return's
            ' quantity.
            sSql = sSql & "  ( pbilldetl.bdn_qty - DECODE(NVL(MRC_CANCEL , 'N') , 'N', NVL(pbilldetl.bdn_retqty,0),0)) qty, "
            sSql = sSql & "  ( PBILLDETL.BDN_LOOSE - DECODE(NVL(MRC_CANCEL , 'N') , 'N', NVL(PBILLDETL.BDN_RETLOS,0),0)) looseqty, "
            sSql = sSql & "  NVL(pbilldetl.rpn_copayment,'0') rpn_copayment, "
            sSql = sSql & "  pbillmast.do_code, "
            sSql = sSql & "  " & sLowerCase & "(meddesc.itc_desc) itc_desc , "
            sSql = sSql & "  NVL(pbillmast.bmc_ipop,'OP') bmc_ipop, "
            ' The discount, GST, copayment, tax and cess balances below follow the same rule,
            ' taking off the joined return line's amount unless that return is cancelled.
            sSql = sSql & "  NVL(pbilldetl.bmn_disamt,'0')- DECODE(NVL(MRC_CANCEL , 'N'),'N', NVL( MRETDETL.MRN_DISAMT,0),0) bmn_disamt, "
            sSql = sSql & "  pbilldetl.rpc_scheme, "
            sSql = sSql & "  NVL(pbillmast.sc_code,'') sc_code, "
            sSql = sSql & "  pbc_itc_breakable, "
            sSql = sSql & "  pbn_itn_breakqty, "
            sSql = sSql & "  pbillmast.vsc_slno vsc_slno, "
            sSql = sSql & "  NVL(pbillmast.bmn_outcoll,'0') bmn_outcoll, "
            ' bmn_netamt is the bill's net amount less the summed net amounts of the return joined
            ' to this line; with no joined return line the subquery sum is NULL and so is the
            ' result.
            sSql = sSql & "  NVL(pbillmast.bmn_netamt,'0')- "
            sSql = sSql & "  (SELECT SUM(MRETMAST.MRN_NETAMT) "
            sSql = sSql & "  FROM MRETMAST "
            sSql = sSql & "  WHERE MRETMAST.MRC_SLNO =MRETDETL.MRC_SLNO "
            sSql = sSql & "  AND MRETDETL.BMC_SLNO   ='" & SqlText(sBmcSlno) & "' "
            sSql = sSql & "  ) bmn_netamt, "
            sSql = sSql & "  pbillmast.bmc_cacr, "
            sSql = sSql & "  pbillmast.bmc_chqno, "
            sSql = sSql & "  pbillmast.bmn_cheque, "
            sSql = sSql & "  NVL(pbillmast.ins_slno,'') ins_slno, "
            sSql = sSql & "  TO_CHAR(pbillmast.bmd_chqdate,'dd/mm/yyyy') bmd_chqdate, "
            sSql = sSql & "  pbillmast.bmc_accno, "
            sSql = sSql & "  pbillmast.bmc_name, "
            sSql = sSql & "  pbillmast.bmn_card, "
            sSql = sSql & "  bmc_cardno, "
            sSql = sSql & "  bmc_cardname, "
            sSql = sSql & "  pbillmast.ip_no ip_no, "
            sSql = sSql & "  " & sLowerCase & "(medcategory.mcc_alias)mcc_alias , "
            sSql = sSql & "  pbilldetl.bmn_saletax, "
            sSql = sSql & "  NVL(pbillmast.pt_no,'') pt_no, "
            sSql = sSql & "  NVL(pbillmast.cu_code,'') cu_code, "
            sSql = sSql & "  NVL(customer.cuc_name,'') cuc_name, "
            sSql = sSql & "  " & sLowerCase & "(NVL(medmanuf.mfc_desc,medmanuf.mfc_alias)) mfc_desc," & sLowerCase & "(medmanuf.mfc_alias) mfc_alias , "
            sSql = sSql & "  meddesc.itc_hsncode, "
            sSql = sSql & "  NVL(pbilldetl.bdn_cgstamt,'0') - DECODE(NVL(MRC_CANCEL , 'N') , 'N' , NVL( MRETDETL.MRN_CGSTAMT,0) , 0) bdn_cgstamt, "
            sSql = sSql & "  NVL(pbilldetl.bdn_sgstamt,'0') - DECODE(NVL(MRC_CANCEL , 'N') , 'N' , NVL( MRETDETL.MRN_SGSTAMT,0) , 0) bdn_sgstamt, "
            sSql = sSql & "  pbilldetl.itn_mrp AS itemmrpwithtax, "
            ' amount values what is left on the line at MRP: remaining strips times MRP plus
            ' remaining loose units times MRP over PBN_ITN_BREAKQTY, less the remaining discount.
            ' MRP 30, break quantity 10, 2 strips and 5 loose left and 6 discount give 60 + 15 - 6
            ' = 69; decode skips a part whose remaining count is 0.
            sSql = sSql & "    ( (decode((pbilldetl.bdn_qty - pbilldetl.bdn_retqty),0,0,(pbilldetl.itn_mrp * (pbilldetl.bdn_qty - pbilldetl.bdn_retqty))) + decode((PBILLDETL.BDN_LOOSE - PBILLDETL.BDN_RETLOS),0,0,((PBILLDETL.ITN_MRP/PBILLDETL.PBN_ITN_BREAKQTY) * (PBILLDETL.BDN_LOOSE - PBILLDETL.BDN_RETLOS))) ) - (NVL(pbilldetl.bmn_disamt,'0')- DECODE(NVL(MRC_CANCEL , 'N') , 'N' , NVL( MRETDETL.MRN_DISAMT,0) , 0))) AS amount ,  "
            sSql = sSql & "  rtrim(patient.ptc_loadd1 "
            sSql = sSql & "  || ', ' "
            sSql = sSql & "  || ( "
            sSql = sSql & "  CASE "
            sSql = sSql & "    WHEN patient.ptc_loadd2 IS NOT NULL "
            sSql = sSql & "    THEN patient.ptc_loadd2 "
            sSql = sSql & "      || ', ' "
            sSql = sSql & "  END ) "
            sSql = sSql & "  || ( "
            sSql = sSql & "  CASE "
            sSql = sSql & "    WHEN patient.ptc_loadd3 IS NOT NULL "
            sSql = sSql & "    THEN patient.ptc_loadd3 "
            sSql = sSql & "      || ', ' "
            sSql = sSql & "  END ) "
            sSql = sSql & "  || ( "
            sSql = sSql & "  CASE "
            sSql = sSql & "    WHEN patient.ptc_loadd4 IS NOT NULL "
            sSql = sSql & "    THEN patient.ptc_loadd4 "
            sSql = sSql & "  END ),', ') fulladdress, "
            sSql = sSql & "  patient.ptc_lophone, "
            ' ptc_ptname drops dots from the salutation alias and adds one dot before the name, so
            ' an alias stored with or without a dot comes out the same way.
            sSql = sSql & " ((select replace(salutation.sac_alias,'.','') from salutation where salutation.sa_code(+) = pbillmast.sa_code) || '.' || pbillmast.hoc_ptname) as ptc_ptname, "
            ' DPC_DESC is looked up through the doctor's speciality, with ampersands doubled as in
            ' the print query.
            sSql = sSql & "  (SELECT initcap ( REPLACE ( department.DPC_DESC , '&' , '&&' ) ) "
            sSql = sSql & "  FROM department, "
            sSql = sSql & "    speciality "
            sSql = sSql & "  WHERE department.DP_CODE =speciality.dp_code "
            sSql = sSql & "  AND doctor.SP_CODE       =speciality.sp_code "
            sSql = sSql & "  ) DPC_DESC, "
            sSql = sSql & "  pbillmast.bmn_yearage,pbillmast.bmn_monthage,pbillmast.bmn_dayage, "
            sSql = sSql & "  (SELECT ptc_desc FROM pattype WHERE patient.pt_code=pattype.pt_code "
            sSql = sSql & "  )pattype, "
            sSql = sSql & "  doctor.doc_name, "
            sSql = sSql & "  pbilldetl.itn_originalmrp, "
            ' balamt divides BDN_AMOUNT by the remaining strips and adds BDN_AMOUNT over the break
            ' quantity divided by the remaining loose units; decode gives 0 for a part whose
            ' remaining count is 0 instead of dividing by zero. An amount of 100 with 4 strips and
            ' no loose units left gives 25.
            sSql = sSql & " ( DECODE((PBILLDETL.BDN_QTY - PBILLDETL.BDN_RETQTY) ,0,0,(PBILLDETL.BDN_AMOUNT/(PBILLDETL.BDN_QTY - PBILLDETL.BDN_RETQTY)) ) + DECODE((pbilldetl.bdn_loose - PBILLDETL.BDN_RETLOS) , 0 , 0 , ((PBILLDETL.BDN_AMOUNT/PBILLDETL.PBN_ITN_BREAKQTY) / (pbilldetl.bdn_loose - PBILLDETL.BDN_RETLOS))) ) balamt, "
            sSql = sSql & "  NVL( PBILLDETL.BMN_DISAMT , 0) BMN_DISAMT , "
            sSql = sSql & "  NVL(pbilldetl.rpn_copayment ,0) - DECODE(NVL(mrc_cancel , 'N') , 'N' , NVL(MRETDETL.RPN_RTCOPAYMENT , 0) , 0) copayment, "
            sSql = sSql & "  NVL(PBILLDETL.BDN_TOTTAXCH ,0)  - DECODE(NVL(mrc_cancel , 'N') , 'N' , NVL(MRETDETL.MRN_TOTTAXCH , 0) , 0) AS totalch , "
            sSql = sSql & "  NVL(PBILLDETL.BDN_TOTTAXCR ,0)  - DECODE(NVL(mrc_cancel , 'N') , 'N' , NVL(MRETDETL.MRN_TOTTAXCR , 0) , 0) AS totalcr , "
            sSql = sSql & "  NVL(PBILLDETL.BMN_CESS ,0)  - DECODE(NVL(mrc_cancel , 'N') , 'N' , NVL(MRETDETL.MRN_CESS , 0) , 0) AS totCess ,"
            sSql = sSql & "  NVL(BDN_CGSTPER , 0) BDN_CGSTPER , "
            sSql = sSql & "  NVL(BDN_SGSTPER , 0) BDN_SGSTPER , "
            sSql = sSql & "  NVL(PBILLMAST.BMN_CREDIT,0) BMN_CREDIT, "
            ' USERNAME and COUNTER come from the header of return mrcslno; when mrcslno is empty
            ' Oracle reads '' as NULL, the comparison never matches and both come back null.
            sSql = sSql & "  (SELECT USERS.USC_NAME"
            sSql = sSql & "      FROM MRETMAST, USERS"
            sSql = sSql & "    WHERE "
            sSql = sSql & "   MRETMAST.mrc_slno   ='" & SqlText(mrcslno) & "'"
            sSql = sSql & "  AND MRETMAST.US_CODE=USERS.US_CODE(+)"
            sSql = sSql & "  ) USERNAME ,OUTLET.OUC_DESC ,"
            sSql = sSql & "  (SELECT PHCOUNTER.PCC_DESC "
            sSql = sSql & "      FROM MRETMAST, PHCOUNTER"
            sSql = sSql & "    WHERE MRETMAST.PC_CNTRCODE =PHCOUNTER.PC_CNTRCODE(+)"
            sSql = sSql & "  AND MRETMAST.mrc_slno   ='" & SqlText(mrcslno) & "'"
            sSql = sSql & "  ) COUNTER, "
            ' REMARKS is filled only on rows whose joined return line belongs to mrcslno.
            sSql = sSql & "  (SELECT MRC_REMARKS FROM MRETMAST WHERE MRETMAST.MRC_SLNO = MRETDETL.MRC_SLNO"
            sSql = sSql & "  AND MRETDETL.mrc_slno   ='" & SqlText(mrcslno) & "') REMARKS,bed.bdc_no,NURSTATION.NSC_DESC,"
            sSql = sSql & "  " & sLowerCase & "(medgencomb.CMC_DESC) Genericname, "
            sSql = sSql & " NVL(PBILLDETL.BDN_IGSTAMT ,0)  - DECODE(NVL(mrc_cancel , 'N') , 'N' , NVL(MRETDETL.MRN_IGSTAMT , 0) , 0) AS BDN_IGSTAMT,nvl(MRN_IGSTPER,0) MRN_IGSTPER,"
            sSql = sSql & " nvl(pbillmast.BMC_IGSTBILL,'N') BMC_IGSTBILL,Doctor.DOC_REGNO,pbillmast.PTC_SEX,TO_CHAR(pbilldetl.bmd_date,'dd/MM/yyyy hh:mi:ss AM') bildateTime "
            sSql = sSql & " FROM pbilldetl, "
            sSql = sSql & "  meddesc, "
            sSql = sSql & "  pbillmast, "
            sSql = sSql & "  medcategory, "
            sSql = sSql & "  customer, "
            sSql = sSql & "  medmanuf, "
            sSql = sSql & "  patient, "
            sSql = sSql & "  salutation, "
            sSql = sSql & "  doctor, "
            sSql = sSql & "  MRETDETL,outlet,bed,NURSTATION,medgencomb "
            sSql = sSql & "WHERE ( meddesc.it_code                        = pbilldetl.it_code ) "
            sSql = sSql & "AND meddesc.mc_code                            = medcategory.mc_code (+) "
            sSql = sSql & "AND ( pbillmast.bmc_slno                       = pbilldetl.bmc_slno ) "
            sSql = sSql & "AND ( pbillmast.cu_code                        = customer.cu_code (+) ) "
            sSql = sSql & "AND (pbilldetl.bmc_slno                        = '" & SqlText(sBmcSlno) & "') "
            sSql = sSql & "AND meddesc.mf_code                            = medmanuf.mf_code (+) "
            sSql = sSql & "AND pbillmast.pt_no                            = patient.pt_no (+) "
            sSql = sSql & "AND pbillmast.Bd_code                          = bed.Bd_code (+) "
            sSql = sSql & "AND salutation.sa_code(+)                         = patient.sa_code "
            sSql = sSql & "AND pbillmast.do_code                          = doctor.do_code "
            ' The (+) on each MRETDETL condition keeps bill lines the return did not touch, with
            ' null MRETDETL columns that the NVL calls above turn into 0.
            sSql = sSql & "AND PBILLDETL.BMC_SLNO                         = MRETDETL.BMC_SLNO(+) "
            sSql = sSql & "AND PBILLDETL.IT_CODE                          = MRETDETL.IT_CODE(+) "
            sSql = sSql & "AND PBILLDETL.ITC_DOCNO                        = MRETDETL.ITC_DOCNO(+) "
            sSql = sSql & "AND PBILLDETL.ITC_DOCTYPE                      = MRETDETL.ITC_DOCTYPE(+) "
            sSql = sSql & "AND PBILLDETL.ITC_SLNO                         = MRETDETL.ITC_SLNO(+) "
            ' Lines already fully returned are left out: a line needs remaining strips or
            ' remaining loose units.
            sSql = sSql & "AND (pbilldetl.bdn_qty - pbilldetl.bdn_retqty > 0 or pbilldetl.bdn_loose - pbilldetl.bdn_retlos > 0) "
            sSql = sSql & "  AND MRETDETL.OU_CODE=OUTLET.OU_CODE(+) "
            sSql = sSql & " AND BED.NS_CODE=NURSTATION.NS_CODE(+) "
            sSql = sSql & "AND  MEDDESC.CM_CODE = medgencomb.CM_CODE(+) "
            ' Putting (+) on the return-serial literal keeps that filter inside the outer join, so
            ' bill lines stay even when mrcslno has no lines for them.
            sSql = sSql & " AND MRETDETL.MRC_SLNO (+)                      = '" & SqlText(mrcslno) & "' ORDER BY PBILLDETL.BDN_SLNO "
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            cmd.CommandText = sSql
            dt = New DataTable
            ' The reader is handed to Using so it is closed before the connection is.
            reader = cmd.ExecuteReader()
            Using reader
                dt.Load(reader)
            End Using

            con.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function
    Public Function GetBillNoFromMedicineReturn(ByVal returnno As String) As DataTable
        Dim settings As New AppSettings
        Dim sSql As String = ""
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = settings.GetConnectionString()

            con.Open()
            cmd.Connection = con
            ' Lists the distinct bills referenced by a return that still have at least one line
            ' with strips or loose units not yet returned; a null quantity makes its condition
            ' unknown, so such a line does not count.
            sSql = "SELECT distinct PBILLMAST.BM_NO bm_no, "
            sSql = sSql & "  mretdetl.bmc_slno bmc_slno "
            sSql = sSql & "FROM mretdetl, "
            sSql = sSql & "  PBILLMAST, "
            sSql = sSql & "  PbillDETL "
            sSql = sSql & "WHERE MRETDETL.bmc_slno  = pbillmast.bmc_slno "
            sSql = sSql & "AND PBILLMAST.bmc_slno   = PbillDETL.bmc_slno "
            sSql = sSql & "AND ((BDN_QTY-BDN_RETQTY >0) "
            sSql = sSql & "OR (BDN_Loose-BDN_RETLOS)>0) "
            ' The return serial is the only filter.
            sSql = sSql & "AND mretdetl.MRC_SLNO    = '" & SqlText(returnno) & "' "
            cmd.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function CalculateBalanceAmount(ByVal _BmcSlno As String, ByVal _MhCode As String) As Boolean
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Errorlog As New ClassDbFunctions
        Dim reader As OleDb.OleDbDataReader
        Try
            conn.ConnectionString = settings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' A row comes back only when the bill exists in the hospital and its net amount
            ' exceeds what has been returned against it, with nulls counted as 0: net 500 with 200
            ' returned gives True, 500 with 500 gives False.
            sSql = "SELECT BMC_SLNO FROM PBILLMAST WHERE (NVL(BMN_NETAMT,0)-NVL(BMN_MRETAMT,0))>0 AND BMC_SLNO='" & SqlText(_BmcSlno) & "' AND MH_CODE='" & SqlText(_MhCode) & "' "
            cmd.CommandText = sSql
            reader = cmd.ExecuteReader()
            Using (reader)
                dt.Load(reader)
            End Using
            conn.Close()
            ' The answer rests only on whether such a row was found.
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                               " Exception Path : " & _
                               System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors also give False, the same answer as a fully returned or missing bill.
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ' Doubles single quotes so a value stays inside its SQL string literal.
    Private Shared Function SqlText(ByVal value As String) As String
        ' Doubling each single quote keeps the value inside its literal: it's becomes it''s, which
        ' Oracle reads back as it's. Only quotes are changed.
        Return Replace(value, "'", "''")
    End Function

    ' Binds each comma separated entry of a list as a parameter and returns the placeholders for an IN clause.
    Private Shared Function BindList(ByVal cmd As OleDb.OleDbCommand, ByVal values As String) As String
        ' Each entry becomes one ? placeholder, the positional marker OleDb uses, so parameters
        ' must be added in the same order as the marks appear in the SQL.
        Dim marks As New List(Of String)
        ' Appending an empty string turns Nothing into an empty string before splitting; an empty
        ' input still yields one parameter with an empty value.
        For Each part As String In (values & "").Split(","c)
            ' Spaces and surrounding single quotes are stripped, so both B1,B2 and 'B1', 'B2' bind
            ' the values B1 and B2. The name uses the current parameter count, giving p0, p1 and
            ' so on, though OleDb matches by position rather than name.
            cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, part.Trim().Trim("'"c))
            marks.Add("?")
        Next
        ' The marks are joined with commas, so two entries give ?,? for the IN list.
        Return String.Join(",", marks.ToArray())
    End Function
End Class
