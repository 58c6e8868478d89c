Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports System.Configuration
Imports System.IO
Imports System.Data.OleDb
Public Class ParameterSettingsDAL
    Private sClinicalUser As String = ""
    Public Function RetrieveparamData(ByVal Mhcode As String) As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            sSql = " SELECT ipparam.ipc_billsep, ipparam.ipn_cash, ipparam.ipn_credit, "
            sSql += "       ipparam.ipn_compli, ipparam.ipn_recp, ipparam.ipn_arno, "
            sSql += "       ipparam.ipn_pettyno, ipparam.ipn_part, ipparam.ipc_advrec, "
            sSql += "       ipparam.ipn_advform, ipparam.ipn_advfor, ipparam.ipn_advback, "
            sSql += "       ipparam.ipc_vscode, ipparam.ipc_nucode, ipparam.ipc_medccode, "
            sSql += "       ipparam.ipc_ther, ipparam.ipc_oper, ipparam.ipc_anest, "
            sSql += "       ipparam.ipc_anshour, ipparam.ipc_medicine, ipparam.ipc_pharmacy, "
            sSql += "       ipparam.ipc_phcode, ipparam.ipc_bill, ipparam.ipc_telephone, "
            sSql += "       ipparam.ipc_tlcode, ipparam.ipc_fixhead, ipparam.ipn_billform, "
            sSql += "       ipparam.ipn_forward, ipparam.ipn_backward, ipparam.ou_code, "
            sSql += "       ipparam.ipc_surgery, ipparam.ipc_preprbill, ipc_recordpr, "
            sSql += "       ipparam.ipc_codentry, ipparam.ipc_bed, ipc_asst_reqd, NVL(ipparam.ipn_days,0) As ipn_days, "
            sSql += "       ipc_allhead, ipc_modidate, ipn_recport, ipn_recform, ipc_partreceipt, "
            sSql += "       ipc_partbilladv, ipc_advdesc, ipparam.ip_key, ipparam.preprint, "
            sSql += "       ipparam.ipc_barcodeport, ipparam.ipc_barcodeprint, ipparam.ipc_canteen, "
            sSql += "       ipparam.ipc_canteencode, ipparam.ipc_ipno, ipd_lastipnumber, "
            sSql += "       disfixhead, ipc_docvisit_fee_in_bill, ipc_doc_vs_code, "
            sSql += "       approximate_form, srv_dateedit, ipc_cathead, sharesc_code, "
            sSql += "       ipc_housekeeping, ipc_partph, ipc_partbl, ipc_modifyrate_visit, "
            sSql += "       ipc_docbill, ipparam.ip_passreq, "
            sSql += "       NVL (ipscheme_procedurename, 'N') ipscheme_procedurename, "
            sSql += "       NVL (ipc_pastry, 'N') ipc_pastry,IPN_BEDSKFW,IPN_BEDSKBK,ipc_staffscheme,'N' gatepass, "
            sSql += "         nvl(ipc_ipmedret_aft_discharge,'N') ipc_ipmedret_aft_discharge, "
            sSql += "       nvl(ipc_svrtaxformedicine,'Y') ipc_svrtaxformedicine,nvl(IPN_CRDECROUND,0)IPN_CRDECROUND, "
            sSql += "         IPC_CASHTYPE,IPC_CREDITTYPE,IPC_COMPLITYPE,nvl(ipn_netdecround,0)ipn_netdecround, "
            sSql += "         nvl(IPC_NEXTDAYRENT_INAPPROX    ,'Y')  IPC_NEXTDAYRENT_INAPPROX, "
            sSql += "         nvl(ipc_modifyrate_service,'N') ipc_modifyrate_service,'' hosprefix , "
            sSql += "         nvl(ipc_rndtype,'N') ipc_rndtype, nvl(ipc_round,0) ipc_round,nvl(ipc_iprecord,'F') ipc_iprecord, "
            sSql += "       ipparam.ipc_preprintrecpt,nvl(IPN_IDLETIME,0)IPN_IDLETIME,IPC_CURRENCYCONVERSION,IPC_ACCEPTDISCOUNTCATEGORY,'' expdate,mh_code, "
            sSql += "         IPC_GENDERWISEROOMALLOCATION,NVL(IPC_HALFDAYROOMRENT,'N')IPC_HALFDAYROOMRENT,NVL(IPN_MINHRFORHALFDAYRENT,0)IPN_MINHRFORHALFDAYRENT, "
            sSql += "         NVL(IPN_MINHRFORFULLDAYRENT,2)IPN_MINHRFORFULLDAYRENT,ip_key,NVL(IPC_HALFDAYROOMRENT,'N')IPC_HALFDAYROOMRENT,NVL(IPN_MINHRFORHALFDAYRENT,0)IPN_MINHRFORHALFDAYRENT, "
            sSql += "         NVL(IPN_MINHRFORFULLDAYRENT,2)IPN_MINHRFORFULLDAYRENT,IPC_NEWBORN_SACODE,nvl(ipc_deathdetls_discentry    ,'Y')ipc_deathdetls_discentry,IPPARAM.IPC_THER,    "
            sSql += "         IPPARAM.IPC_OPER, IPPARAM.IPC_anest, IPPARAM.ipc_chief, IPPARAM.ipc_1stasst, IPPARAM.ipc_2ndasst, IPPARAM.ipc_3rdasst,  IPPARAM.ipc_anest2, IPPARAM.ipc_guest, "
            sSql += "          IPPARAM.IPC_anshour, IPPARAM.IPC_surgery,IPPARAM.IPC_IDPROOFREQ, ipc_asst_reqd,ipc_anaes_final,ipc_oper_final,ipc_tlcode,ipc_telephone,IPC_CHECKOUTPATH,"
            sSql += "             IPC_TELEENABLE, IPPARAM.IPC_ALLOCSETTLEMENTPOPUP, IPC_ALLOC_DEFADVSEL, "
            sSql += "         nvl(IPC_CHECKVISIT_ADMISSION,0) IPC_CHECKVISIT_ADMISSION,nvl(IPN_CASHALERTLIMIT,0)IPN_CASHALERTLIMIT,nvl(IPN_CASHBLOCKLIMIT,0)IPN_CASHBLOCKLIMIT,  "
            sSql += " nvl(IPC_REIPAPPROVAL,'N') IPC_REIPAPPROVAL , nvl(IPN_REIPHOURS,24) IPN_REIPHOURS,Ipparam.Ipn_Backdays,Ipparam.Ipc_Taxwithslab "
            sSql = sSql & "  FROM ipparam where mh_code = ? "
            odbcCmd.CommandText = sSql
            odbcCmd.Parameters.AddWithValue("?", If(Mhcode, String.Empty))
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    Public Function RetrieveProcategory() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            sSql = "  SELECT PROCATEGORY.PC_CODE , PROCATEGORY.PCC_DESC , PROCATEGORY.PCC_ALIAS FROM PROCATEGORY WHERE (  PROCATEGORY.PCC_STATUS = 'Y'  ) "
            sSql += " ORDER BY PROCATEGORY.PCC_DESC ASC   "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    Public Function RetrieveAutovisitype() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn

            sSql = " select VS_CODE, VSC_DESC from VISITYPE where VSC_STATUS='Y'  ORDER BY VSC_DESC ASC "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    Public Function RetrieveOutlet() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn

            sSql = " SELECT  OUTLET.OUC_DESC , OUTLET.OUC_ALIAS , OUTLET.OU_CODE FROM OUTLET WHERE ( OUTLET.OUC_STATUS = 'Y' )  ORDER BY OUTLET.OUC_DESC ASC "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    Public Function RetrieveScheme() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn

            sSql = "SELECT SCHEMEMAST.SC_CODE, SCHEMEMAST.SCC_DESC, SCHEMEMAST.SCC_ALIAS FROM SCHEMEMAST WHERE ( SCHEMEMAST.SCC_STATUS = 'Y' ) "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    Public Function RetrieveSalutation() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            sSql = " SELECT  SALUTATION.SA_CODE , SALUTATION.SAC_DESC , SALUTATION.SAC_SEX , SALUTATION.SAC_ALIAS FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) "
            sSql = sSql & " ORDER BY SALUTATION.SAC_ALIAS ASC"
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    Public Function RetrieveHospital(ByVal Mhcode As String) As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            sSql = " select hospital.ho_code, nvl(hospital.HOD_SERVICETAXPER,0) HOD_SERVICETAXPER , hospital.hoc_serviceregno, nvl(hospital.HOD_EDCESSAXPER,0) HOD_EDCESSAXPER , nvl(hospital.HOD_SHEDCESSAXPER,0) HOD_SHEDCESSAXPER , hospital.hon_servicetaxdecrnd , hospital.hoc_creditcardexpdt , "
            sSql = sSql & "hospital.hon_edcesstaxdecrnd, hospital.hon_shedcesstaxdecrnd  from hospital "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    Public Function SaveData(ByVal SaveDto As ParameterSettingsDto) As Boolean
        Dim tran As OleDbTransaction = Nothing
        Dim AppSettings As AppSettings = New AppSettings
        Dim oDbF As ClassDbFunctions
        Dim oData As DataTable
        Dim conn As New OleDbConnection
        Dim odbcCmd As New OleDbCommand
        oDbF = New ClassDbFunctions
        oData = New DataTable

        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            tran = conn.BeginTransaction()
            odbcCmd.Transaction = tran

            sSql = "update ipparam set ipc_billsep='" & SaveDto.IPC_BILLSEP & "', ipn_cash='" & SaveDto.IPN_CASH & "', ipn_credit='" & SaveDto.IPN_CREDIT & "',  "
            sSql = sSql & "       ipn_compli='" & SaveDto.IPN_COMPLI & "', ipn_recp='" & SaveDto.IPN_RECP & "', ipn_arno='" & SaveDto.IPN_ARNO & "',  "
            sSql = sSql & "       ipn_pettyno='" & SaveDto.IPN_PETTYNO & "', ipn_part='" & SaveDto.IPN_PART & "', ipc_advrec='" & SaveDto.IPC_ADVREC & "',  "
            sSql = sSql & "       ipc_vscode='" & SaveDto.IPC_VSCODE & "', ipc_nucode='" & SaveDto.IPC_NUCODE & "', ipc_medccode='" & SaveDto.IPC_MEDCCODE & "',  "
            sSql = sSql & "       ipc_ther='" & SaveDto.IPC_THER & "', ipc_oper='" & SaveDto.IPC_OPER & "', ipc_anest='" & SaveDto.IPC_ANEST & "',  "
            sSql = sSql & "       ipc_anshour='" & SaveDto.IPC_ANSHOUR & "', ipc_medicine='" & SaveDto.IPC_MEDICINE & "', ipc_pharmacy='" & SaveDto.IPC_PHARMACY & "',  "
            sSql = sSql & "       ipc_phcode='" & SaveDto.IPC_PHCODE & "', ipc_bill='" & SaveDto.IPC_BILL & "', ipc_telephone='" & SaveDto.IPC_TELEPHONE & "',  "
            sSql = sSql & "       ipc_tlcode='" & SaveDto.IPC_TLCODE & "', ipc_fixhead='" & SaveDto.IPC_FIXHEAD & "', "
            sSql = sSql & "       ou_code='" & SaveDto.OU_CODE & "',  "
            sSql = sSql & "       ipc_surgery='" & SaveDto.IPC_SURGERY & "', ipc_recordpr='" & SaveDto.IPC_RECORDPR & "',  "
            sSql = sSql & "       ipc_codentry='" & SaveDto.IPC_CODENTRY & "', ipc_bed='" & SaveDto.IPC_BED & "', ipc_asst_reqd='" & SaveDto.IPC_ASST_REQD & "', ipn_days='" & SaveDto.IPN_DAYS & "',  "
            sSql = sSql & "       ipc_allhead='" & SaveDto.IPC_ALLHEAD & "', ipc_modidate='" & SaveDto.IPC_MODIDATE & "', ipc_partreceipt='" & SaveDto.IPC_PARTRECEIPT & "',  "
            sSql = sSql & "       ipc_partbilladv='" & SaveDto.IPC_PARTBILLADV & "', ipc_advdesc='" & SaveDto.IPC_ADVDESC & "', "
            sSql = sSql & "       ipc_canteen='" & SaveDto.IPC_CANTEEN & "',  "
            sSql = sSql & "       ipc_canteencode='" & SaveDto.IPC_CANTEENCODE & "', ipc_ipno='" & SaveDto.IPC_IPNO & "', ipd_lastipnumber='" & SaveDto.IPD_LASTIPNUMBER & "',  "
            sSql = sSql & "       disfixhead='" & SaveDto.DISFIXHEAD & "', ipc_docvisit_fee_in_bill='" & SaveDto.IPC_DOCVISIT_FEE_IN_BILL & "', ipc_doc_vs_code='" & SaveDto.IPC_DOC_VS_CODE & "',  "
            sSql = sSql & "       srv_dateedit='" & SaveDto.SRV_DATEEDIT & "', ipc_cathead='" & SaveDto.IPC_CATHEAD & "', sharesc_code='" & SaveDto.SHARESC_CODE & "',  "
            sSql = sSql & "       ipc_housekeeping='" & SaveDto.IPC_HOUSEKEEPING & "', ipc_partph='" & SaveDto.IPC_PARTPH & "', ipc_partbl='" & SaveDto.IPC_PARTBL & "', ipc_modifyrate_visit='" & SaveDto.IPC_MODIFYRATE_VISIT & "',  "
            sSql = sSql & "       ipc_docbill='" & SaveDto.IPC_DOCBILL & "', ip_passreq='" & SaveDto.IP_PASSREQ & "',  "
            sSql = sSql & "       ipscheme_procedurename='" & SaveDto.IPSCHEME_PROCEDURENAME & "',  "
            sSql = sSql & "        ipc_pastry='" & SaveDto.IPC_PASTRY & "', ipc_staffscheme='" & SaveDto.IPC_STAFFSCHEME & "',  "
            sSql = sSql & "         ipc_ipmedret_aft_discharge='" & SaveDto.IPC_IPMEDRET_AFT_DISCHARGE & "',  "
            sSql = sSql & "        ipc_svrtaxformedicine='" & SaveDto.IPC_SVRTAXFORMEDICINE & "',IPN_CRDECROUND='" & SaveDto.IPN_CRDECROUND & "',  "
            sSql = sSql & "         IPC_CASHTYPE='" & SaveDto.IPC_CASHTYPE & "',IPC_CREDITTYPE='" & SaveDto.IPC_CREDITTYPE & "',IPC_COMPLITYPE='" & SaveDto.IPC_COMPLITYPE & "',ipn_netdecround='" & SaveDto.IPN_NETDECROUND & "',  "
            sSql = sSql & "         IPC_NEXTDAYRENT_INAPPROX='" & SaveDto.IPC_NEXTDAYRENT_INAPPROX & "',  "
            sSql = sSql & "         ipc_modifyrate_service ='" & SaveDto.IPC_MODIFYRATE_SERVICE & "',  "
            sSql = sSql & "         ipc_rndtype='" & SaveDto.IPC_RNDTYPE & "', ipc_round='" & SaveDto.IPC_ROUND & "',ipc_iprecord='" & SaveDto.IPC_IPRECORD & "',  "
            sSql = sSql & "       ipc_preprintrecpt='" & SaveDto.IPC_PREPRINTRECPT & "',IPN_IDLETIME='" & SaveDto.IPN_IDLETIME & "',IPC_CURRENCYCONVERSION='" & SaveDto.IPC_CURRENCYCONVERSION & "',IPC_ACCEPTDISCOUNTCATEGORY='" & SaveDto.IPC_ACCEPTDISCOUNTCATEGORY & "',  "
            sSql = sSql & "         IPC_GENDERWISEROOMALLOCATION='" & SaveDto.IPC_GENDERWISEROOMALLOCATION & "',IPC_HALFDAYROOMRENT='" & SaveDto.IPC_HALFDAYROOMRENT & "',IPN_MINHRFORHALFDAYRENT='" & SaveDto.IPN_MINHRFORHALFDAYRENT & "',  "
            sSql = sSql & "        IPN_MINHRFORFULLDAYRENT='" & SaveDto.IPN_MINHRFORFULLDAYRENT & "',  "
            sSql = sSql & "         IPC_NEWBORN_SACODE='" & SaveDto.IPC_NEWBORN_SACODE & "',ipc_deathdetls_discentry='" & SaveDto.IPC_DEATHDETLS_DISCENTRY & "',  "
            sSql = sSql & "          ipc_chief='" & SaveDto.IPC_CHIEF & "', ipc_1stasst='" & SaveDto.IPC_1STASST & "', ipc_2ndasst='" & SaveDto.IPC_2NDASST & "', ipc_3rdasst='" & SaveDto.IPC_3RDASST & "',  ipc_anest2='" & SaveDto.IPC_ANEST2 & "', ipc_guest='" & SaveDto.IPC_GUEST & "',  "
            sSql = sSql & "          ipc_anaes_final='" & SaveDto.IPC_ANAES_FINAL & "',ipc_oper_final='" & SaveDto.IPC_OPER_FINAL & "',IPC_CHECKOUTPATH='" & SaveDto.IPC_CHECKOUTPATH & "',IPC_TELEENABLE='" & SaveDto.IPC_TELEENABLE & "',IPC_IDPROOFREQ='" & SaveDto.idproofreq & "', "
            sSql = sSql & "    IPC_ALLOCSETTLEMENTPOPUP='" & SaveDto.IPC_ALLOCSETTLEMENTPOPUP & "',"
            sSql = sSql & "    IPC_ALLOC_DEFADVSEL='" & SaveDto.IPC_ALLOC_DEFADVSEL & "',"
            sSql = sSql & "    IPC_CHECKVISIT_ADMISSION='" & SaveDto.doc_visitduradmission & "',IPN_CASHALERTLIMIT='" & SaveDto.IPC_AlertLimt & "',IPN_CASHBLOCKLIMIT='" & SaveDto.IPC_BlockLimt & "',"
            sSql = sSql & "    IPC_REIPAPPROVAL='" & SaveDto.IPC_REIPAPPROVAL & "',IPN_REIPHOURS=" & SaveDto.IPN_REIPHOURS & ",Ipn_Backdays = " & SaveDto.Ipn_Backdays & ", "
            sSql = sSql & "Ipc_TaxwithSlab = '" & SaveDto.Ipc_Taxwithslab & "' "
            sSql = sSql & "   where mh_code = '" & SaveDto.MH_CODE & "' "
            odbcCmd.CommandText = sSql
            odbcCmd.ExecuteNonQuery()
            sSql = " update hospital set HOD_SERVICETAXPER='" & SaveDto.HOD_SERVICETAXPER & "', hoc_serviceregno='" & SaveDto.hoc_serviceregno & "', HOD_EDCESSAXPER='" & SaveDto.HOD_EDCESSAXPER & "', HOD_SHEDCESSAXPER='" & SaveDto.HOD_SHEDCESSAXPER & "', hoc_creditcardexpdt='" & SaveDto.hoc_creditcardexpdt & "', "
            sSql = sSql & "hon_servicetaxdecrnd='" & SaveDto.hon_servicetaxdecrnd & "' , hon_edcesstaxdecrnd='" & SaveDto.hon_edcesstaxdecrnd & "', hon_shedcesstaxdecrnd='" & SaveDto.hon_shedcesstaxdecrnd & "' "
            odbcCmd.CommandText = sSql
            odbcCmd.ExecuteNonQuery()

            sSql = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            sSql += "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            sSql += "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            sSql += "Values ('IP',Sysdate,Null,Sysdate,'Parameter Setting', "
            sSql += "Null, "
            sSql += "'M', "
            sSql += "Null, "
            sSql += "Null, "
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', "
            sSql += "'Parameter Setting', "
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', "
            sSql = sSql & "'" & HttpContext.Current.Session("HoCode") & "', "
            sSql += "'" & System.Environment.MachineName & "', "
            sSql += "'" & System.Environment.UserName & "', "
            sSql += "'" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(4) & "') "
            odbcCmd.CommandText = sSql
            odbcCmd.ExecuteNonQuery()

            tran.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
