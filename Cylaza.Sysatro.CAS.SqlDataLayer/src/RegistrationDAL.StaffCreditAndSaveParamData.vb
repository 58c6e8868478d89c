Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization
Imports System.Reflection.MethodBase

Partial Public Class RegistrationDAL

#Region "Get Data"

    Public Function GetProCategories(ByVal Searchval As String) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim objCommand As OleDbCommand
        Dim con As OleDbConnection = New OleDbConnection()

        objCommand = New OleDbCommand()
        Dim objDataTable As DataTable = New DataTable()
        Dim strSql = ""
        Dim sMode = ""

        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            objCommand.Connection = con

            strSql = " SELECT PC_CODE, PCC_DESC FROM PROCATEGORY WHERE PCC_STATUS='Y'  "

            If Len(Trim(Searchval)) > 0 Then
                strSql += " and PCC_DESC like ? "
                objCommand.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If

            strSql += " order by PCC_DESC "
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"

            objCommand.CommandText = strSql

            Using rdr = objCommand.ExecuteReader()
                objDataTable.Load(rdr)
            End Using

            con.Close()

            Return objDataTable

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing


        Finally
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

    Public Function GetStaffCredit(ByVal Searchval As String) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim objCommand As OleDbCommand
        Dim con As OleDbConnection = New OleDbConnection()

        objCommand = New OleDbCommand()
        Dim objDataTable As DataTable = New DataTable()
        Dim strSql = ""
        Dim sMode = ""

        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            objCommand.Connection = con

            strSql = "SELECT CU_CODE ,CUC_NAME FROM CUSTOMER WHERE CUC_STATUS ='Y'   "

            If Len(Trim(Searchval)) > 0 Then
                strSql += " and CUC_NAME like ? "
                objCommand.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If

            strSql += " order by CUC_NAME "
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"

            objCommand.CommandText = strSql

            Using rdr = objCommand.ExecuteReader()
                objDataTable.Load(rdr)
            End Using

            con.Close()

            Return objDataTable

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing


        Finally
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

    Public Function GetStaffScheme(ByVal Searchval As String) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim objCommand As OleDbCommand
        Dim con As OleDbConnection = New OleDbConnection()

        objCommand = New OleDbCommand()
        Dim objDataTable As DataTable = New DataTable()
        Dim strSql = ""
        Dim sMode = ""

        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            objCommand.Connection = con

            strSql = "SELECT  sc_code,scc_desc from schememast where scc_status='Y'   "

            If Len(Trim(Searchval)) > 0 Then
                strSql += " and scc_desc like ? "
                objCommand.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If

            strSql += " order by scc_desc "
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"

            objCommand.CommandText = strSql

            Using rdr = objCommand.ExecuteReader()
                objDataTable.Load(rdr)
            End Using

            con.Close()

            Return objDataTable

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing


        Finally
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

#End Region

#Region "Param"

    Public Function SaveParamData(ByVal SaveDto As OpParamDto, ByVal _ApplogDTO As ApplogDto) As Boolean
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim _ClassDbFunctions As ClassDbFunctions
        Dim tErrorTable As DataTable
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objCommand As OleDbCommand = New OleDbCommand()
        Dim tran As OleDbTransaction
        _ClassDbFunctions = New ClassDbFunctions()
        tErrorTable = New DataTable()

        Dim strSql As String = ""
        Dim sMode = ""

        Try

            sClinicalUser = _AppSettings.GetClinicalUser()

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            objCommand.Connection = con
            tran = con.BeginTransaction()
            objCommand.Transaction = tran

            strSql &= "UPDATE OPPARAM "
            strSql &= "SET "
            strSql &= "  opc_visit_graceminutes='" & SaveDto.OPC_VISIT_GRACEMINUTES & "',"
            strSql &= "  opc_newregtype='" & SaveDto.OPC_NEWREGTYPE & "',"
            strSql &= "  opc_patnamesplit='" & SaveDto.OPC_PATNAMESPLIT & "',"
            strSql &= "  opc_admisschk='" & SaveDto.OPC_ADMISSCHK & "',"
            strSql &= "  opc_tokenentry='" & SaveDto.OPC_TOKENENTRY & "',"
            strSql &= "  opc_print='" & SaveDto.OPC_PRINT & "',"
            strSql &= "  OPPARAM.OPC_CHAR='" & SaveDto.OPC_CHAR & "',"
            strSql &= "  OPPARAM.OPN_BACKDAYS='" & SaveDto.OPN_BACKDAYS & "',"
            strSql &= "  OPPARAM.OPC_PTCODE='" & SaveDto.OPC_PTCODE & "',"
            strSql &= "  OPPARAM.OPD_MINDOB=to_date('" & SaveDto.OPD_MINDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," '--Minimum DOB Date
            strSql &= "  OPPARAM.OPN_LASTVISIT='" & SaveDto.OPN_LASTVISIT & "'," '--Consider Last Visit Details
            strSql &= "  OPPARAM.OPC_RECPORT='" & SaveDto.OPC_RECPORT & "'," '--receipt port
            strSql &= "  Opparam.opc_rentype='" & SaveDto.OPC_RENTYPE & "'," '--Re-Registration Takes As New 
            strSql &= "  OPPARAM.OPC_REGCODE='" & SaveDto.OPC_REGCODE & "'," '--registration priority
            strSql &= "  OPPARAM.OPC_CONCODE='" & SaveDto.OPC_CONCODE & "'," '--consultation priority
            strSql &= "  OPPARAM.OPC_RENCODE='" & SaveDto.OPC_RENCODE & "'," '--Re-Registration priority
            strSql &= "  OPPARAM.OPC_ADVCODE='" & SaveDto.OPC_ADVCODE & "'," '--advance booking  priority
            strSql &= "  OPPARAM.OPC_SPLCODE='" & SaveDto.OPC_SPLCODE & "'," '--special clinic payment
            strSql &= "  OPPARAM.OPC_MLCCODE='" & SaveDto.OPC_MLCCODE & "'," '--MLC Priority
            strSql &= "  OPPARAM.OPC_MODIFYCONSULT='" & SaveDto.OPC_MODIFYCONSULT & "'," '--modify consultation details
            strSql &= "  OPPARAM.OPC_MODIFYADVBOOK='" & SaveDto.OPC_MODIFYADVBOOK & "'," '--modify advance BOOKING
            strSql &= "  OPPARAM.OPC_MODIFYSPLFEE='" & SaveDto.OPC_MODIFYSPLFEE & "'," '--modify special clinic b fee
            strSql &= "  OPPARAM.OPC_MODIFYADMFEES='" & SaveDto.OPC_MODIFYADMFEES & "'," '--modify admission fees
            strSql &= "  OPC_BILLPRINT='" & SaveDto.OPC_BILLPRINT & "'," '--print bill for modification
            strSql &= "  OPC_BILLPORT='" & SaveDto.OPC_BILLPORT & "'," '--Bill Printing Port
            strSql &= "  OPN_FORWARD='" & SaveDto.OPN_FORWARD & "'," '--Forward Movement
            strSql &= "  OPN_BACKWARD='" & SaveDto.OPN_BACKWARD & "'," '--Backward Movement
            strSql &= "  opc_billform='" & SaveDto.OPC_BILLFORM & "'," '--Bill Form 
            strSql &= "  OPC_PREPRINT ='" & SaveDto.OPC_PREPRINT & "'," '--Pre-Printed Receipt Format
            strSql &= "  OPC_RECPRINT='" & SaveDto.OPC_RECPRINT & "'," '--Receipt Printing Required
            strSql &= "  OPN_FORWREC='" & SaveDto.OPN_FORWREC & "'," '--Forward Movement
            strSql &= "  OPN_BACKREC='" & SaveDto.OPN_BACKREC & "'," '--Backward Movement
            strSql &= "  OPC_RECFORM='" & SaveDto.OPC_RECFORM & "'," '--Receipt Form
            strSql &= "  opc_prerec='" & SaveDto.OPC_PREREC & "'," '--Default Bill for Pre-Reg,Consultation
            strSql &= "  OPC_BILLSL='" & SaveDto.OPC_BILLSL & "'," '--Bill Serial Number
            strSql &= "  OPC_LISTALL='" & SaveDto.OPC_LISTALL & "'," '--List all pending Receipt
            strSql &= "  OPC_DOCVISIT='" & SaveDto.OPC_DOCVISIT & "'," '--Doctor wise search for Visit
            strSql &= "  OPC_ACCEPTAUTHORITY='" & SaveDto.OPC_ACCEPTAUTHORITY & "'," '--Accept Authority
            strSql &= "  OPC_MODIFYRATE_BILLING='" & SaveDto.OPC_MODIFYRATE_BILLING & "',"
            strSql &= "  OPPARAM.OPC_BARCODEPORT='" & SaveDto.OPC_BARCODEPORT & "'," '--Barcode Printing Port
            strSql &= "  OPPARAM.OPC_BARCODEPRINT='" & SaveDto.OPC_BARCODEPRINT & "'," '--Print Barcodes for Doctor /Diagnostics Visit
            strSql &= "  OPC_CROSSCODE='" & SaveDto.OPC_CROSSCODE & "'," '--Consider Cr Dct Code in Registration
            strSql &= "  STICKER_FW='" & SaveDto.STICKER_FW & "'," '--Sticker Forward Movement 
            strSql &= "  STICKER_BW='" & SaveDto.STICKER_BW & "'," '--Sticker Backward
            strSql &= "  DOB_AUTOCAL='" & SaveDto.DOB_AUTOCAL & "',"
            strSql &= "  OPC_NATION='" & SaveDto.OPC_NATION & "'," '--nationality on new reg
            strSql &= "  OPC_BARCODE_REGSCREEN='" & SaveDto.OPC_BARCODE_REGSCREEN & "'," '--print barcode from reg screen
            strSql &= "  OPN_BILLFORWARD='" & SaveDto.OPN_BILLFORWARD & "'," '--Bill Forward Movement 
            strSql &= "  OPN_BILLBACKWARD='" & SaveDto.OPN_BILLBACKWARD & "'," '--Bill Backward Movement 
            strSql &= "  opc_card_regscreen='" & SaveDto.OPC_CARD_REGSCREEN & "'," '--print smart card from reg screen
            strSql &= "  OPC_AUTOCHAROUT='" & SaveDto.OPC_AUTOCHAROUT & "'," '--character out in auto popup
            strSql &= "  OPC_OPER='" & SaveDto.OPC_OPER & "'," '--Operator Incentive 
            strSql &= "  OPC_THER='" & SaveDto.OPC_THER & "'," '--Therapist incentive
            strSql &= "  OPC_ANEST='" & SaveDto.OPC_ANEST & "'," '-- Anesthesia
            strSql &= "  OPC_ANEST2='" & SaveDto.OPC_ANEST2 & "'," '-- anesthesia 2
            strSql &= "  OPC_MEDCCODE='" & SaveDto.OPC_MEDCCODE & "'," '-- Medical coding screen enabled
            strSql &= "  OPC_CHIEF='" & SaveDto.OPC_CHIEF & "'," '--chief medical officer
            strSql &= "  OPC_1STASST='" & SaveDto.OPC_1STASST & "'," '--1st assistant surgeon
            strSql &= "  OPC_2NDASST='" & SaveDto.OPC_2NDASST & "'," '--2nd assistant surgeon
            strSql &= "  OPC_3RDASST='" & SaveDto.OPC_3RDASST & "'," '--3rd assistant surgeon
            strSql &= "  OPC_GUEST='" & SaveDto.OPC_GUEST & "'," '--guest surgeon
            strSql &= "  OPC_TOKEN_CHK='" & SaveDto.OPC_TOKEN_CHK & "'," '--display token in check in list
            strSql &= "  OPC_PASSREQ='" & SaveDto.OPC_PASSREQ & "'," '--Password Required for discount permission , authority
            strSql &= "  OPC_VISITBASEDOPCREDIT='" & SaveDto.OPC_VISITBASEDOPCREDIT & "'," '--Visit Based Credit OP Bill Entry
            strSql &= "  OPC_PASSREQ_CONSOLIDATE='" & SaveDto.OPC_PASSREQ_CONSOLIDATE & "'," '--Password required while Consolidate OP Bill
            strSql &= "  OPC_PAYROLL='" & SaveDto.OPC_PAYROLL & "'," '--Payroll entry required for doctor credit only
            strSql &= "  opc_staffsccode='" & SaveDto.OPC_STAFFSCCODE & "'," '--Scheme to be considered as Staffscheme while Adding New Reg
            strSql &= "  opc_showimage='" & SaveDto.OPC_SHOWIMAGE & "'," '--Display image in billing screen
            strSql &= "  OPC_ACCEPTDISCOUNTCATEGORY='" & SaveDto.OPC_ACCEPTDISCOUNTCATEGORY & "'," '--Accept Discount Category in Billing
            strSql &= "  OPC_ALLVISITSEL_CONSOLIDATE='" & SaveDto.OPC_ALLVISITSEL_CONSOLIDATE & "'," '--Select ALL Visit in Consolidate Bill Printing
            strSql &= "  OPC_DOCATTACH_CONSOLIDATE='" & SaveDto.OPC_DOCATTACH_CONSOLIDATE & "'," '--Document Attach in Consolidate Bill Printing
            strSql &= "  OPN_HOLIDAY='" & SaveDto.OPN_HOLIDAY & "'," '--Consider Holiday count for Go Back While Registration
            strSql &= "  OPC_PATNOGENMODE='" & SaveDto.OPC_PATNOGENMODE & "'," '--Patient No Generated Mode
            strSql &= "  OPC_OPRECORD='" & SaveDto.OPC_OPRECORD & "'," '--OP record Linking with CR No Required
            strSql &= "  OPC_CHARTROOMWISE='" & SaveDto.OPC_CHARTROOMWISE & "'," '--Chart Room wise Casualty Register
            strSql &= "  OPC_ISSUNEW='" & SaveDto.OPC_ISSUNEW & "'," '--Medical Record Issue Screen
            strSql &= "  OPC_MARKMESSAGE='" & SaveDto.OPC_MARKMESSAGE & "'," '--Mark message
            strSql &= "  OPC_MRDYEARLYSERNO_REQ='" & SaveDto.OPC_MRDYEARLYSERNO_REQ & "'," '--Medical Record Yearly SERNO Required and Configurable yearly reset
            strSql &= "  OPC_RESETMRDYEARLYSERNO='" & SaveDto.OPC_RESETMRDYEARLYSERNO & "'," '--Reset Medical Record Yearly SERNo
            strSql &= "  OPC_REGVISIT='" & SaveDto.OPC_REGVISIT & "'," '--Set Visit Based Registration List Status As 'RG' for unpaid Reg Visits
            strSql &= "  OPC_REGREQ_NEWREG='" & SaveDto.OPC_REGREQ_NEWREG & "'," '-- Registration Required While New Reg
            strSql &= "  OPC_MOBILEREQ_NEWREG='" & SaveDto.OPC_MOBILEREQ_NEWREG & "'," '--Mobile NO Required While New Reg 
            strSql &= "  OPC_SENCITIZEN_PTCODE='" & SaveDto.OPC_SENCITIZEN_PTCODE & "'," '--Assign Patients DOB Based PtCode as Sr.Citizen 
            strSql &= "  OPC_DOCFEES='" & SaveDto.OPC_DOCFEES & "'," '--Display Only Doc Visit selection
            strSql &= "  OPC_INSCARDPATH='" & SaveDto.OPC_INSCARDPATH & "'," '--Insurance Path in Registration Screen
            strSql &= "  OPC_TAKENUSERREQ='" & SaveDto.OPC_TAKENUSERREQ & "'," '--Required Token username
            strSql &= "  OPC_INSCARDSAVEMODE='" & SaveDto.OPC_INSCARDSAVEMODE & "'," '--Insurance Card Saved As File/Database
            strSql &= "  OPN_CROSSCONSULTDAYS='" & SaveDto.OPN_CROSSCONSULTDAYS & "'," '--Crossconsultation days incase of Slip generation
            strSql &= "  OPC_FOREIGNSCCODE='" & SaveDto.OPC_FOREIGNSCCODE & "'," '--consider foreign scheme code for scheme
            strSql &= "  OPN_SENCITIZEN_AGELIMIT='" & SaveDto.OPN_SENCITIZEN_AGELIMIT & "'," '--Sr.Citizen Age Limit for DOB Based PtCode
            strSql &= "  OPC_ZEROBILLPDCODE='" & SaveDto.OPC_ZEROBILLPDCODE & "'," '--Assign Pending dispatch status for Zero bill
            strSql &= "  OPC_COLL='N',"
            strSql &= "  OPC_PATIENTIMAGEPATH='" & SaveDto.OPC_PATIENTIMAGEPATH & "'," '--Patient Image Path
            strSql &= "  OPC_INSPAYMODE='" & SaveDto.OPC_INSPAYMODE & "'," '--Insurance Payment Modes
            strSql &= "  OPC_BACKDAYSEDITMODE='" & SaveDto.OPC_BACKDAYSEDITMODE & "'" '--Back Day Modification Is Allowed Date Wise

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()

            strSql = ""
            strSql = "update opparam_multi set "
            strSql &= "  OPN_LAOPNO='" & SaveDto.OPN_LAOPNO & "'," '--last op of day no
            strSql &= "  OPN_REGFEE='" & SaveDto.OPN_REGFEE & "'," '--registration fees
            strSql &= "  OPN_RENFEE='" & SaveDto.OPN_RENFEE & "'," '--re-registration fees
            strSql &= "  OPN_ADVFEE='" & SaveDto.OPN_ADVFEE & "'," '--advance booking fees
            strSql &= "  OPN_SPLFEE='" & SaveDto.OPN_SPLFEE & "'," '--min special clinic fees
            strSql &= "  OPN_VSNO='" & SaveDto.OPN_VSNO & "'," '--Visit sheet no
            strSql &= "  OPN_MLC='" & SaveDto.OPN_MLC & "'," '--MLC no
            strSql &= "  OPN_ADVBOOK='" & SaveDto.OPN_ADVBOOK & "'," '--Advance BOOKING NO
            strSql &= "  OPN_PETTYNO='" & SaveDto.OPN_PETTYNO & "'," '--Petty Slip no
            strSql &= "  OPC_BILLOUTLET='" & SaveDto.OPC_BILLOUTLET & "'," 'Billing outlet
            strSql &= "  opc_appointmentsms='" & SaveDto.opc_appointmentsms & "'," '--appointment scheduling
            strSql &= "  opc_issfiletype2='" & SaveDto.opc_issfiletype2 & "'," '--file issue type2/3
            strSql &= "  opc_billcounter='" & SaveDto.opc_billcounter & "'," '--Default billing counter as same as consultation counter
            strSql &= "  opc_patinfofromcardreader='" & SaveDto.opc_patinfofromcardreader & "'," '--patient information from cardreader
            strSql &= "  opc_cptentryinbilling='" & SaveDto.opc_cptentryinbilling & "'," '--CPT entry in billing screen
            strSql &= "  OPC_FIRST='" & SaveDto.OPC_FIRST & "'," '--First Name
            strSql &= "  OPC_OUCODE='" & SaveDto.OPC_OUCODE & "',"
            strSql &= "  opc_sep_cashcollection='" & SaveDto.opc_sep_cashcollection & "'," '--Separate Cash Collection
            strSql &= "  opc_obproccode='" & SaveDto.opc_obproccode & "'," '--Observation procedure code
            strSql &= "  opc_docstopalertinterval='" & SaveDto.opc_docstopalertinterval & "'," '--Doctor Stop Alert Interval
            strSql &= "  opc_staffcrcocode='" & SaveDto.OPC_STAFFCRCOCODE & "'," '--Doctor Code to be considered for Staff OP Credit Bill
            strSql &= " OPN_RENPRD='" & SaveDto.OPN_RENPRD & "'," '--Re-Registration Period
            strSql &= "  OPC_REFUNDWITHREQ='" & SaveDto.OPC_REFUNDWITHREQ & "'," '-- Refund With Request
            strSql &= " OPC_PTBILLFEEBACK = '" & SaveDto.OPC_PTBILLFEEBACK & "', "
            strSql &= " OPN_VISITCLOSEDAYS = " & SaveDto.opvisitclosedays & ", "
            strSql &= " OPC_NATIONALIDFORMAT = '" & SaveDto.NationalIdFormat & "', "
            strSql &= " OPC_MOBILENOFORMAT = '" & SaveDto.MobileNumberFormat & "', "
            strSql &= "Opc_Rounding = '" & SaveDto.Opc_Rounding & "', "
            strSql &= "Opc_Rndtype = '" & SaveDto.Opc_Rndtype & "', "
            strSql &= "Opn_Round = " & SaveDto.Opn_Round & ", "
            strSql &= "OPC_BLOCKCONSOLBILLPEND = '" & SaveDto.OPC_BLOCKCONSOLBILLPEND & "' "
            strSql = strSql & " where opparam_multi.MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()

            strSql = ""
            strSql = "update multihospital set "
            strSql &= "  mhc_retassamebilltype='" & SaveDto.mhc_retassamebilltype & "',"
            strSql &= "  mhc_docwiseregren='" & SaveDto.mhc_docwiseregren & "',"
            strSql &= "  MHC_DEPOSITBANKREQ='" & SaveDto.MHC_DEPOSITBANKREQ & "'," '--deposit with bank required
            strSql &= "  MHC_CUSTOMTOKDISP='" & SaveDto.MHC_CUSTOMTOKDISP & "'," '--custom token display in token issue screen
            strSql &= "  MHC_USERWISECASHCLOSE='" & SaveDto.MHC_USERWISECASHCLOSE & "' ,"
            strSql &= " MHC_ADVANCEREFUNDREQ='" & SaveDto.AdvanceRefundWithRequest & "' "
            strSql = strSql & " where multihospital.MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()

            strSql = ""
            strSql = "update hospital set "
            strSql &= "  hoc_creditcardexpdt='" & SaveDto.hoc_creditcardexpdt & "' "
            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()

            strSql = ""

            strSql &= "UPDATE opcounter "
            strSql = strSql & "SET opcounter.bl_code       ='" & SaveDto.bl_code & "', "
            strSql = strSql & "  opcounter.OPC_PHOUTLET    ='" & SaveDto.OPC_PHOUTLET & "', "
            strSql = strSql & "  opcounter.OPC_PHCOUNTER   ='" & SaveDto.OPC_PHCOUNTER & "', "
            strSql = strSql & "  opcounter.OPC_PHBILLADD   ='" & SaveDto.OPC_PHBILLADD & "', "
            strSql = strSql & "  opcounter.CNC_CASHTYPE    ='" & SaveDto.CNC_CASHTYPE & "', "
            strSql = strSql & "  opcounter.CNC_CREDITTYPE  ='" & SaveDto.CNC_CREDITTYPE & "', "
            strSql = strSql & "  opcounter.CNC_COMPLITYPE  ='" & SaveDto.CNC_COMPLITYPE & "', "
            strSql = strSql & "  opcounter.CNC_OPCREDITTYPE='" & SaveDto.CNC_OPCREDITTYPE & "' "
            strSql = strSql & "WHERE cn_code='" & HttpContext.Current.Session("OpCounter") & "' "
            strSql = strSql & "AND opc_mhcode='" & HttpContext.Current.Session("HoCode") & "'"

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()

            sMode = sMode & strSql

            With _ApplogDTO
                strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  " & _
                     "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  " & _
                     ", apc_mhcode  ) VALUES ( '" & .APC_MODULE & "' , SYSDATE ,  " & "'" & .APC_DOCNO & "' ,to_date( '" & .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'), '" & .APC_TYPE & "' , '" & .APC_BEFORE & "' , '" & .APC_ACTION & "' , '" & .APC_AFTER & "' ,  " & _
                     "'" & .PT_NO & "' , '" & .US_CODE & "' ,  '" & .CREATED_US_CODE & "' , '" & .apc_mhcode & "'  )  "

                objCommand.CommandText = strSql
                objCommand.ExecuteNonQuery()
            End With

            tran.Commit()
            con.Close()

            Return True

        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & _
                                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                                System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                                System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

#End Region

End Class
