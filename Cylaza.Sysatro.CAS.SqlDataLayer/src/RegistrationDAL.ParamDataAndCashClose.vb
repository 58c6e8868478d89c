' Reads lookup and configuration data for billing and registration from an Oracle-style database
' through OleDb, and returns each result as a DataTable. Every function follows the same steps:
' take the connection string from a new AppSettings, open a private connection, build the SQL
' text, bind values to positional markers, load the reader into a table, and dispose command and
' connection in Finally. GetBillHeadDetails and GetParamData take the hospital code from the web
' session, while GetParamDataSub and GetUserCashCloseMultiHospital take it as an argument. Calls
' share no state and may be made in any order, but each needs a live HttpContext, at least for its
' error logging.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class RegistrationDAL

   ''' <summary>
   ''' Returns up to 50 active rows from VW_PRODESCRIPTION for the session's hospital code, each
   ''' with code, description, alias and rate. An OU_CODE argument narrows the result to one outlet,
   ''' and searchVal narrows it to descriptions that contain it. Either filter is skipped when its
   ''' argument is empty or only whitespace. A Nothing argument throws at Trim inside the Try, so it
   ''' is logged and surfaces as the wrapped "Failed" exception.
   ''' </summary>
   Public Function GetBillHeadDetails(Optional searchVal As String = "", Optional OU_CODE As String = "") As DataTable

      ' Each call builds its own command and connection and releases them in Finally, so nothing
      ' is held between calls.
      Dim Appset As New AppSettings
      Dim command As OleDbCommand = New OleDbCommand
      Dim connection As OleDbConnection = New OleDbConnection
      Dim strquery As String = ""
      Dim dttable As DataTable = New DataTable

      Try
         ' Open sits inside the Try, so a connection failure is logged and rethrown like a query
         ' error, and Finally still disposes both objects.
         connection.ConnectionString = Appset.GetConnectionString()
         connection.Open()
         command.Connection = connection

         strquery &= "SELECT PD_CODE, "
         strquery &= "  PDC_DESC, "
         strquery &= "  PDC_ALIAS, "
         strquery &= "  PDN_RATE "
         strquery &= "FROM VW_PRODESCRIPTION PRODESCRIPTION "
         ' OleDb binds "?" markers by position and treats the parameter names only as labels.
         ' Parameters must be added in the order their markers appear in the text: hospital code,
         ' then outlet, then search term.
         strquery &= "WHERE PRODESCRIPTION.PDC_STATUS = 'Y' AND MH_CODE=? "
         ' Convert.ToString turns a missing session entry into an empty string instead of
         ' throwing. HttpContext.Current must exist, so this works only while a web request is
         ' being served.
         command.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))

         ' The outlet filter and its parameter are appended together, so the marker count and the
         ' parameter count stay equal whichever optional filters are present.
         If (OU_CODE.Trim().Length > 0) Then
            strquery += "   AND OU_CODE=?"
            command.Parameters.AddWithValue("@OuCode", OU_CODE)

         End If

         If searchVal.Trim().Length > 0 Then
            ' The wildcards are joined to the bound value in SQL with ||, so the user's text stays
            ' a parameter and is never spliced into the statement.
            strquery += " AND (PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%') "
            ' The term is uppercased and commas become spaces before binding. For example,
            ' "para,cet" binds "PARA CET" and matches any description containing that text.
            command.Parameters.AddWithValue("@SearchVal", searchVal.ToUpper().Replace(",", " "))

         End If

         ' Oracle numbers rows with ROWNUM before ORDER BY in the same query. The sort therefore
         ' sits in the inner query and the limit on the wrapping one, so the 50 rows returned are
         ' the first 50 descriptions alphabetically rather than 50 arbitrary rows sorted
         ' afterwards.
         strquery &= "   ORDER BY PRODESCRIPTION.PDC_DESC ASC"
         strquery = "SELECT * FROM (" & strquery & ") WHERE ROWNUM <= 50"

         command.CommandText = strquery

         ' DataTable.Load takes its columns from the reader's schema, so callers see the SELECT
         ' names and aliases as column names.
         Using reader As OleDbDataReader = command.ExecuteReader()
            dttable.Load(reader)
         End Using

         Return dttable

      Catch ex As Exception
         ' The log entry records class, method, message and request URL. This also reads
         ' HttpContext.Current, so a failure outside a request throws again here.
         Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         ' The original exception is kept as InnerException; callers see only the "Failed "
         ' message at the top level.
         Throw New Exception("Failed ", ex)
      Finally
         ' Finally runs after both Return and Throw, and disposing the connection also closes it.
         command.Dispose()
         connection.Dispose()

      End Try

   End Function


   ''' <summary>
   ''' Returns code, name and alias of every active customer, ordered by name, optionally narrowed
   ''' to names containing searchVal. There is no hospital filter and no row limit, so the result
   ''' grows with the table.
   ''' </summary>
   Public Function Getcustomer(Optional searchVal As String = "") As DataTable

      Dim Appset As New AppSettings
      Dim command As OleDbCommand = New OleDbCommand
      Dim connection As OleDbConnection = New OleDbConnection
      Dim strquery As String = ""
      Dim dttable As DataTable = New DataTable

      Try
         connection.ConnectionString = Appset.GetConnectionString()
         connection.Open()
         command.Connection = connection


         ' The quoted upper-case identifiers name the same objects as the unquoted CUSTOMER
         ' references further on, because Oracle stores unquoted names in upper case.
         strquery = " SELECT  ""CUSTOMER"".""CU_CODE"" , " & _
          "          ""CUSTOMER"".""CUC_NAME"" , " & _
          "          ""CUSTOMER"".""CUC_ALIAS""     "
         strquery &= "   FROM ""CUSTOMER""      WHERE ( CUSTOMER.CUC_STATUS = 'Y' )  "

         If searchVal.Trim().Length > 0 Then
            ' This is the only marker, so there is no binding order to keep. A blank or
            ' whitespace-only search returns the whole active list.
            strquery += " AND (CUSTOMER.CUC_NAME LIKE '%' || ? || '%')"
            command.Parameters.AddWithValue("@SearchVal", searchVal.ToUpper().Replace(",", " "))

         End If

         ' The ORDER BY is appended after the optional filter so the clauses stay in valid SQL
         ' order.
         strquery &= "  ORDER BY ""CUSTOMER"".""CUC_NAME""          ASC   "

         command.CommandText = strquery

         Using reader As OleDbDataReader = command.ExecuteReader()
            dttable.Load(reader)
         End Using

         Return dttable

      Catch ex As Exception
         Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Throw New Exception("Failed ", ex)
      Finally
         command.Dispose()
         connection.Dispose()

      End Try

   End Function


   ''' <summary>
   ''' Returns the operational parameter set for the session's hospital as one wide result. It
   ''' combines columns from the OPPARAM_multi and multihospital rows for that code, columns from
   ''' opparam, and descriptions looked up for many of the stored codes. Callers can therefore show
   ''' each code with its text without further queries.
   ''' </summary>
   Public Function GetParamData(Optional searchVal As String = "") As DataTable
      Dim Appset As New AppSettings
      Dim command As OleDbCommand = New OleDbCommand
      Dim connection As OleDbConnection = New OleDbConnection
      Dim strquery As String = ""
      Dim dttable As DataTable = New DataTable
      Try
         connection.ConnectionString = Appset.GetConnectionString()
         connection.Open()
         command.Connection = connection

         strquery &= "SELECT OPPARAM_multi.MH_CODE, "
         strquery &= "  MHC_DESC, "
         strquery &= "  OPPARAM_multi.OPN_RENPRD, "
         strquery &= "  OPPARAM_multi.OPN_RENFEE, "
         strquery &= "  OPPARAM_multi.OPN_LAOPNO ,"
         strquery &= "  OPPARAM_multi.OPN_VSNO, "
         strquery &= "  OPPARAM_multi.OPC_FIRST, "
         strquery &= "  OPPARAM_multi.OPN_BILLNO, "
         strquery &= "  OPPARAM_multi.OPN_VSNEW, "
         strquery &= "  OPPARAM_multi.OPN_REGFEE, "
         strquery &= "  OPPARAM_multi.OPN_ADVFEE, "
         strquery &= "  OPPARAM_multi.OPN_SPLFEE, "
         strquery &= "  OPPARAM_multi.OPN_ADVBOOK, "
         strquery &= "  OPPARAM_multi.OPN_MLC, "
         strquery &= "  OPPARAM_multi.OPN_PETTYNO, "
         strquery &= "  OPPARAM_multi.OPN_APPNO, "
         strquery &= "  OPPARAM_multi.OPN_ARNO, "
         strquery &= "  OPPARAM_multi.OPN_ADVREFNO, "
         ' NVL swaps nulls for defaults, so callers get 0 or 'N' instead of DBNull. For example, a
         ' null OPN_VISITCLOSEDAYS comes back as 0. The same pattern repeats for other counts and
         ' flags further down.
         strquery &= "  OPPARAM_multi.OPN_CREDIT_REC,NVL(OPPARAM_multi.OPN_VISITCLOSEDAYS,0) OPN_VISITCLOSEDAYS, "
         strquery &= "  multihospital.mhc_retassamebilltype, "
         ' Literal columns such as this one hold a fixed value in every row, whatever the tables
         ' contain.
         strquery &= "  0 currfield, "
         strquery &= "  MHC_USERWISECASHCLOSE, "
         strquery &= "  mhc_autoversionupdate, "
         strquery &= "  NVL (opc_docstopalertinterval, 0) opc_docstopalertinterval, "
         strquery &= "  NVL (OPC_SEP_CASHCOLLECTION, 'N') OPC_SEP_CASHCOLLECTION, "
         strquery &= "  OPPARAM_multi.OPC_OUCODE, "
         ' This correlated lookup returns the outlet description only for an outlet of type 'O'
         ' with status 'Y'. For any other outlet, OUC_DESC is NULL while OPC_OUCODE is still
         ' returned.
         strquery &= "  (SELECT OUC_DESC "
         strquery &= "  FROM OUTLET "
         strquery &= "  WHERE OUTLET.ouc_type ='O' "
         strquery &= "  AND OUTLET.OUC_STATUS = 'Y' "
         strquery &= "  AND OUTLET.OU_CODE    =OPPARAM_multi.OPC_OUCODE "
         strquery &= "  )OUC_DESC, "
         strquery &= "  OPPARAM_multi.opc_billoutlet, "
         ' The bill outlet and bill counter use the same pattern: only an active BILLCOUNTER or
         ' BLCOUNTER row supplies a description, otherwise it is NULL.
         strquery &= "  (SELECT BILLCOUNTER.BCC_DESC "
         strquery &= "  FROM BILLCOUNTER "
         strquery &= "  WHERE BILLCOUNTER.BCC_STATUS = 'Y' "
         strquery &= "  AND BILLCOUNTER.OU_CODE      =OPPARAM_multi.opc_billoutlet "
         strquery &= "  )BCC_DESC, "
         strquery &= "  OPPARAM_multi.opc_billcounter, "
         strquery &= "  (SELECT CNC_DESC "
         strquery &= "  FROM BLCOUNTER "
         strquery &= "  WHERE CNC_STATUS = 'Y' "
         strquery &= "  AND CN_CODE      =OPPARAM_multi.opc_billcounter "
         strquery &= "  ) CNC_DESC, "
         strquery &= "  OPPARAM_multi.opc_obproccode, "
         strquery &= "  (SELECT PRODESCRIPTION.PDC_DESC "
         strquery &= "  FROM PRODESCRIPTION "
         strquery &= "  WHERE PRODESCRIPTION.PD_CODE=opc_obproccode "
         strquery &= "  )PDC_DESC, "
         strquery &= "  OPPARAM.opc_issunew,OPPARAM.opc_patnogenmode,OPPARAM.opc_oprecord,OPPARAM.opn_holiday, "
         strquery &= " OPPARAM.opc_chartroomwise,OPPARAM.opc_markmessage,OPPARAM.opc_token_chk,OPPARAM.opc_mrdyearlyserno_req,opparam_multi.opc_appointmentsms,"
         strquery &= " OPPARAM.opc_resetmrdyearlyserno,OPPARAM.opc_regvisit,OPPARAM.opc_regreq_newreg,OPPARAM.opc_mobilereq_newreg,OPPARAM.opc_zerobillpdcode,opparam_multi.opc_issfiletype2,"
         strquery &= " OPPARAM.opc_docvisit,OPPARAM.opc_docfees,OPPARAM.opc_inscardpath,OPPARAM.opc_inscardsavemode,OPPARAM.opc_patientimagepath,"
         strquery &= "multihospital.mhc_retassamebilltype,multihospital.mhc_docwiseregren,OPPARAM.opc_takenuserreq,OPPARAM.opn_renprd,opparam_multi.opc_sep_cashcollection,"
         strquery &= "OPPARAM_multi.opc_patinfofromcardreader,OPPARAM_multi.opc_cptentryinbilling,multihospital.MHC_DEPOSITBANKREQ,multihospital.MHC_CUSTOMTOKDISP,"
         strquery &= "  OPPARAM.OPN_HOLIDAY, "
         strquery &= "  OPPARAM.OPC_CHAR, "
         strquery &= "  OPPARAM.OPN_BACKDAYS, "
         strquery &= "  OPPARAM.OPC_PTCODE,"
         ' Each scalar subquery gives NULL when nothing matches. Oracle raises an error if one
         ' finds more than one row, and that error reaches the caller as the wrapped exception.
         strquery &= "  (SELECT PtC_DESC FROM pattype,opparam WHERE pattype.PT_CODE=opparam.OPC_PTCODE ) OPC_pTDesc,"
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.opc_zerobillpdcode=prodescription.PD_CODE) opc_zerobillpdcodeDesc, "
         strquery &= "  OPPARAM.OPD_MINDOB, "
         strquery &= "  OPPARAM.OPN_LASTVISIT, OPPARAM.OPC_RECPORT, "
         strquery &= "  OPPARAM.OPC_issunew, "
         strquery &= "  OPPARAM.OPN_RENPRD, "
         strquery &= "  Opparam.opc_rentype, "
         strquery &= "  OPPARAM.OPC_REGCODE, "
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_REGCODE=prodescription.PD_CODE) OPC_REGCODEDesc, "
         strquery &= "  OPPARAM.OPC_CONCODE, OPPARAM.OPC_COLL ,"
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_CONCODE=prodescription.PD_CODE) OPC_CONCODEDesc, "
         strquery &= "  OPPARAM.OPC_RENCODE, "
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_RENCODE=prodescription.PD_CODE) OPC_RENCODEDesc, "
         strquery &= "  OPPARAM.OPC_ADVCODE, "
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_ADVCODE=prodescription.PD_CODE) OPC_ADVCODEDesc, "
         strquery &= "  OPPARAM.OPC_SPLCODE, "
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_SPLCODE=prodescription.PD_CODE) OPC_SPLCODEDesc, "
         strquery &= "  OPPARAM.OPC_MLCCODE, "
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_MLCCODE=prodescription.PD_CODE) OPC_MLCCODEDesc, "
         strquery &= "  OPPARAM.OPC_MODIFYCONSULT, "
         strquery &= "  OPPARAM.OPC_MODIFYADVBOOK, "
         strquery &= "  OPPARAM.OPC_MODIFYSPLFEE, "
         strquery &= "  OPPARAM.OPC_MODIFYADMFEES, "
         strquery &= "  OPC_BILLPRINT, "
         strquery &= "  OPC_BILLPORT, "
         strquery &= "  OPN_FORWARD, "
         strquery &= "  OPN_BACKWARD, "
         strquery &= "  opc_billform, "
         strquery &= "  OPC_PREPRINT, "
         strquery &= "  OPC_INSPAYMODE, "
         strquery &= "  OPC_RECPRINT, "
         strquery &= "  OPC_RECPORT, "
         strquery &= "  OPN_FORWREC, "
         strquery &= "  OPN_BACKREC, "
         strquery &= "  OPC_RECFORM, "
         strquery &= "  opparam.opc_prerec, "
         strquery &= "  OPC_BILLSL, "
         strquery &= "  OPC_LISTALL, "
         strquery &= "  opc_allvisitsel_consolidate, "
         strquery &= "  OPC_DOCVISIT, "
         strquery &= "  OPC_REGVISIT, "
         strquery &= "  OPC_PRINT, "
         strquery &= "  OPC_ACCEPTAUTHORITY, "
         strquery &= "  OPC_MODIFYRATE_BILLING, "
         strquery &= "  OPPARAM.OPC_PRKEY, "
         strquery &= "  OPPARAM.OPC_BARCODEPORT, "
         strquery &= "  OPPARAM.OPC_BARCODEPRINT, "
         strquery &= "  OPC_CROSSCODE, "
         strquery &= "  (select PDC_DESC from prodescription,opparam where opparam.OPC_CROSSCODE=prodescription.PD_CODE) OPC_CROSSCODEDesc, "
         strquery &= "  STICKER_FW, "
         strquery &= "  STICKER_BW, "
         strquery &= "  DOB_AUTOCAL, "
         strquery &= "  opc_patnamesplit, "
         strquery &= "  OPC_NATION, "
         strquery &= " ( select NCC_NATION  from  nationality,OPPARAM WHERE     NATIONALITY.NC_CODE = OPPARAM.OPC_NATION)OPC_NATIONDESC ,"
         strquery &= "  OPC_BARCODE_REGSCREEN, "
         strquery &= "  OPN_BILLFORWARD, "
         strquery &= "  OPN_BILLBACKWARD, "
         strquery &= "  OPC_AUTOCHAROUT, "
         strquery &= "  OPC_OPER, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_OPER=PROCATEGORY.PC_CODE) OPC_OPERDesc, "
         strquery &= "  OPC_THER, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_THER=PROCATEGORY.PC_CODE) OPC_THERDesc, "
         strquery &= "  OPC_ANEST, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_ANEST=PROCATEGORY.PC_CODE) OPC_ANESTDesc, "
         strquery &= "  OPC_ANEST2, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_ANEST2=PROCATEGORY.PC_CODE) OPC_ANEST2Desc, "
         strquery &= "  OPC_MEDCCODE, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_MEDCCODE=PROCATEGORY.PC_CODE) OPC_MEDCCODEDesc, "
         strquery &= "  OPC_CHIEF, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_CHIEF=PROCATEGORY.PC_CODE) OPC_CHIEFDesc, "
         strquery &= "  OPC_1STASST, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_1STASST=PROCATEGORY.PC_CODE) OPC_1STASSTDesc, "
         strquery &= "  OPC_2NDASST, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_2NDASST=PROCATEGORY.PC_CODE) OPC_2NDASSTDesc, "
         strquery &= "  OPC_3RDASST, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_3RDASST=PROCATEGORY.PC_CODE) OPC_3RDASSTDesc, "
         strquery &= "  OPC_GUEST, "
         strquery &= " (select PCC_DESC from PROCATEGORY,opparam where opparam.OPC_GUEST=PROCATEGORY.PC_CODE) OPC_GUESTDesc, "
         strquery &= "  OPC_TOKEN_CHK, "
         strquery &= "  OPC_PASSREQ, "
         strquery &= "  OPC_TAKENUSERREQ, "
         strquery &= "  NVL (OPC_VISITBASEDOPCREDIT, 'N') OPC_VISITBASEDOPCREDIT, "
         strquery &= "  OPC_PASSREQ_CONSOLIDATE, "
         strquery &= "  OPPARAM_multi.opc_staffcrcocode, "
         ' This lookup is keyed on the OPPARAM_multi code directly and checks no status, so
         ' inactive customers still supply a name.
         strquery &= " (select CUC_NAME  from CUSTOMER where OPPARAM_multi.opc_staffcrcocode=CUSTOMER.CU_CODE) opc_staffcrcocodeDesc, "
         strquery &= "  OPC_PAYROLL, "
         strquery &= "  opc_staffsccode, "
         strquery &= " (select scc_desc  from schememast,opparam where opparam.opc_staffsccode=schememast.sc_code) opc_staffsccodeDesc, "
         ' Doctor fees default to 'Y' when null, while most other flags here default to 'N'.
         strquery &= "  NVL (opc_Docfees, 'Y') opc_Docfees, "
         strquery &= "  NVL (OPN_NETDECROUND, 0) OPN_NETDECROUND, "
         strquery &= "  0 hosdesc, "
         strquery &= "  opc_newregtype, "
         strquery &= "  opc_inscardpath, "
         strquery &= "  opc_inscardsavemode, "
         strquery &= "  opc_inscardimge, "
         strquery &= "  opc_admisschk, "
         strquery &= "  NVL (opc_card_regscreen, 'N') opc_card_regscreen,"
         strquery &= "  NVL (opc_showimage, 'N') opc_showimage, "
         strquery &= "  0 currfield, "
         strquery &= "  OPC_ACCEPTDISCOUNTCATEGORY, "
         strquery &= " nvl( OPC_REFUNDWITHREQ,'')OPC_REFUNDWITHREQ, "
         strquery &= "  OPC_PATNOGENMODE, "
         strquery &= "  (SELECT PATTYPE.PTC_DESC FROM PATTYPE ,opparam where opparam.OPC_SENCITIZEN_PTCODE=PATTYPE.PT_CODE)OPC_SENCITIZEN_PTCODEDesc ,"
         strquery &= "  (SELECT SCHEMEMAST.SCC_DESC FROM SCHEMEMAST ,opparam where opparam.OPC_FOREIGNSCCODE=SCHEMEMAST.SC_CODE)OPC_FOREIGNSCCODEDesc ,"
         ' NVL works inside the subquery, so 'N' appears only when an ipparam row exists with a
         ' null value. With no ipparam row for the hospital, the column is NULL.
         strquery &= "  (SELECT NVL (IPC_SEPTBROUGHTDEADSLNO, 'N') FROM ipparam  where ipparam.Mh_code(+) = OPPARAM_multi.mh_code "
         strquery &= "  ) IPC_SEPTBROUGHTDEADSLNO,opparam.OPC_BILLSL,opparam.OPC_RENTYPE,opparam.OPN_RENPRD,OPC_PATNAMESPLIT, "
         ' These 'N' literals give fixed values under their aliases, independent of the stored
         ' settings.
         strquery &= "  'N' OPC_ISSFILETYPE2,OPC_AUTOCHAROUT,OPC_DOCATTACH_CONSOLIDATE,OPC_SHOWIMAGE,OPN_CROSSCONSULTDAYS,OPC_SENCITIZEN_PTCODE,OPN_SENCITIZEN_AGELIMIT,OPC_FOREIGNSCCODE,OPC_AUTOCHAROUT, "
         strquery &= "opc_token_chk, opc_visit_graceminutes, opn_lastvisit, opc_nation, opc_newregtype, opc_regvisit, dob_autocal, opc_patnamesplit, opc_admisschk, opc_visitbasedopcredit, opc_docfees, opc_docvisit, opc_inscardsavemode, opc_inscardpath, opc_modifyconsult, opc_modifyadmfees, opc_modifyadvbook, opc_modifysplfee, opc_modifyrate_billing, opc_tokenentry, opn_netdecround, opc_billprint, opc_preprint, opc_billport, opn_forward, opn_backward, opc_billform, opn_billforward, opn_billbackward, opc_recprint, opc_recport, opc_inscardimge, opn_forwrec, opn_backrec, opc_recform, opc_prerec, sticker_fw, sticker_bw, opc_print, opc_barcodeprint, opc_barcodeport, opc_barcode_regscreen, OPPARAM.OPC_PRKEY, 0 currfield, 'N' mhc_docwiseregren, 'N' OPC_APPOINTMENTSMS, 'N' OPC_RECPRINT_VISIT, "
         strquery &= "Opparam_Multi.Opc_Ptbillfeeback, "
         strquery &= "Opparam.Opc_Backdayseditmode ,"
         strquery &= "Opparam_Multi.OPC_MOBILENOFORMAT,Opparam_Multi.OPC_NATIONALIDFORMAT,multihospital.MHC_ADVANCEREFUNDREQ,  "
         strquery &= "Opparam_Multi.Opc_Rounding,Opparam_Multi.Opc_Rndtype,Opparam_Multi.Opn_Round,Opparam_Multi.OPC_BLOCKCONSOLBILLPEND,NVL(OPC_APPROXIMATECONSOLBILLPRINT,'N')OPC_APPROXIMATECONSOLBILLPRINT "
         ' opparam has no join condition, so each opparam row pairs with each matching
         ' OPPARAM_multi row. With one row in each, the result is a single row.
         strquery &= "FROM OPPARAM_multi, "
         strquery &= "  multihospital, "
         strquery &= "  opparam "
         strquery += "WHERE OPPARAM_multi.mh_code = multihospital.mh_code "
         ' The hospital code is the only bound value, taken from the session as in
         ' GetBillHeadDetails.
         strquery += "AND OPPARAM_multi.mh_code   = ?"
         command.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
         command.CommandText = strquery
         Using reader As OleDbDataReader = command.ExecuteReader()
            dttable.Load(reader)
         End Using

         Return dttable

      Catch ex As Exception
         Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Throw New Exception("Failed ", ex)
      Finally
         command.Dispose()
         connection.Dispose()

      End Try

   End Function

   ''' <summary>
   ''' Returns the settings of one counter code within one hospital. Along with them come the linked
   ''' pharmacy name, pharmacy counter description and bill series description.
   ''' </summary>
   Public Function GetParamDataSub(MhCode As String, ByVal CnCode As String) As DataTable

      Dim Appset As New AppSettings
      Dim command As OleDbCommand = New OleDbCommand
      Dim connection As OleDbConnection = New OleDbConnection
      Dim strquery As String = ""
      Dim dttable As DataTable = New DataTable

      Try
         connection.ConnectionString = Appset.GetConnectionString()
         connection.Open()
         command.Connection = connection

         ' Only opcounter rows are filtered by the bound codes; PHARMACY and PHCOUNTER supply
         ' looked-up text.
         strquery &= "SELECT CN_CODE, "
         strquery &= "  CNC_DESC, "
         strquery &= "  CNC_CASHTYPE, "
         strquery &= "  CNC_CREDITTYPE, "
         strquery &= "  CNC_COMPLITYPE, "
         strquery &= "  CNC_OPCREDITTYPE, "
         strquery &= "  BL_CODE, "
         strquery &= "  OPC_PHBILLADD, "
         strquery &= "  OPC_PHCOUNTER, "
         strquery &= "  OPC_PHOUTLET, "
         ' The token flags default to 'N' when null, so callers can compare against 'Y' without
         ' checking for DBNull.
         strquery &= "  NVL(OPC_AUTOPRETOKEN,'N')OPC_AUTOPRETOKEN, "
         strquery &= "  NVL(OPC_PRETOKENREQ,'N') OPC_PRETOKENREQ, "
         strquery &= "  PHARMACY.PHC_NAME, "
         strquery &= "  PHCOUNTER.PCC_DESC,bl_code, "
         ' BLC_DESC is NULL when the counter's bl_code matches no BILLSL row.
         strquery &= "  (select BLC_DESC from BILLSL where BILLSL.BL_CODE=opcounter.bl_code) BLC_DESC "
         strquery &= "FROM opcounter, "
         strquery &= "  PHARMACY, "
         strquery &= "  PHCOUNTER "

         strquery &= "WHERE cn_code            =? "
         ' If(x, "") turns Nothing into an empty string. Binding order is CnCode then MhCode,
         ' matching the markers in the text rather than the order of the arguments.
         command.Parameters.AddWithValue("@CnCode", If(CnCode, ""))
         strquery &= "AND opc_mhcode           =? "
         command.Parameters.AddWithValue("@MhCode", If(MhCode, ""))
         ' The Oracle (+) outer joins keep the counter row even when no pharmacy outlet or
         ' pharmacy counter matches; PHC_NAME and PCC_DESC are then NULL.
         strquery &= "AND PHARMACY.OU_CODE (+)    =opcounter.OPC_PHOUTLET "
         strquery &= "AND PHCOUNTER.PC_CNTRCODE(+)=opcounter.OPC_PHCOUNTER"

         command.CommandText = strquery

         Using reader As OleDbDataReader = command.ExecuteReader()
            dttable.Load(reader)
         End Using

         Return dttable

      Catch ex As Exception
         Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Throw New Exception("Failed ", ex)
      Finally
         command.Dispose()
         connection.Dispose()

      End Try

   End Function

   ''' <summary>
   ''' Reads the user-wise cash close flag and the card expiry flag from hospital. There is no WHERE
   ''' clause, so callers get one row per hospital row. A null expiry flag is returned as 'N'; the
   ''' cash close flag is returned as stored.
   ''' </summary>
   Public Function GetUserCashClose() As DataTable
      Dim Appset As New AppSettings
      Dim cmd As OleDbCommand
      Dim con As New OleDbConnection
      cmd = New OleDbCommand
      Dim strquery As String = ""
      Dim dt As New DataTable
      Try
         con.ConnectionString = Appset.GetConnectionString()
         con.Open()
         cmd.Connection = con

         ' Nothing is bound, so the command carries no parameters.
         strquery = "select hoc_userwisecashclose,NVL(hoc_creditcardexpdt,'N') hoc_creditcardexpdt from hospital"


         cmd.CommandText = strquery
         Using reader As OleDbDataReader = cmd.ExecuteReader()
            dt.Load(reader)
         End Using
         Return dt
      Catch ex As Exception
         ' As in the methods above, a failure is logged and rethrown, so an empty table means no
         ' rows.
         Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Throw New Exception("Failed ", ex)
      Finally
         cmd.Dispose()
         con.Dispose()

      End Try
   End Function

   ''' <summary>
   ''' Reads the user-wise cash close flag for one multihospital code, defaulting a null flag to
   ''' 'N'. A Nothing code is bound as an empty string.
   ''' </summary>
   Public Function GetUserCashCloseMultiHospital(MhCode As String) As DataTable
      Dim Appset As New AppSettings
      Dim cmd As OleDbCommand
      Dim con As New OleDbConnection
      cmd = New OleDbCommand
      Dim strquery As String = ""
      Dim dt As New DataTable
      Try
         con.ConnectionString = Appset.GetConnectionString()
         con.Open()
         cmd.Connection = con

         ' The NVL keeps the column name MHC_USERWISECASHCLOSE through its alias, so callers read
         ' the same name as in GetParamData.
         strquery &= "SELECT NVL(MHC_USERWISECASHCLOSE,'N')MHC_USERWISECASHCLOSE "
         strquery &= "FROM multihospital "
         strquery &= "WHERE mh_code=? "
         cmd.Parameters.AddWithValue("@MhCode", If(MhCode, ""))

         cmd.CommandText = strquery
         Using reader As OleDbDataReader = cmd.ExecuteReader()
            dt.Load(reader)
         End Using
         Return dt
      Catch ex As Exception
         ' Failures are logged and rethrown as in GetUserCashClose, so an empty table means an
         ' unknown MhCode.
         Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Throw New Exception("Failed ", ex)
      Finally
         cmd.Dispose()
         con.Dispose()

      End Try
   End Function


End Class
