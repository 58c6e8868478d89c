' Provides search lookups and the save of outpatient parameter settings. The three search methods
' follow one pattern: each opens its own connection, selects active rows, optionally filters on a
' description substring, sorts by that description, keeps the first 50 rows and loads them into a
' DataTable. On an error they log and return Nothing. SaveParamData writes one set of settings on
' one connection and one transaction, in this order: OPPARAM, opparam_multi, multihospital,
' hospital, opcounter, and then an APPLOG row. It commits only after the last statement succeeds,
' and any exception rolls back everything written so far. The session values HoCode and OpCounter
' pick the rows for the hospital-specific and counter-specific updates, so a caller must have them
' set before saving.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization
Imports System.Reflection.MethodBase

Partial Public Class RegistrationDAL

#Region "Get Data"

    ''' <summary>
    ''' Returns up to 50 active PROCATEGORY rows (PC_CODE, PCC_DESC), ordered by description. A
    ''' table with columns but no rows means nothing matched, while Nothing means the query failed
    ''' and was logged, so callers must check for Nothing before reading rows.
    ''' </summary>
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

            ' Trim and Len from Microsoft.VisualBasic treat Nothing as an empty string, so a
            ' Nothing, empty or all-space search adds no filter and the first 50 active categories
            ' come back.
            If Len(Trim(Searchval)) > 0 Then
                strSql += " and PCC_DESC like ? "
                ' The search term is trimmed, upper-cased and wrapped in % so it can match
                ' anywhere in the description; for example, " ab " is sent as "%AB%". OleDb binds
                ' by position, so the "?" name has no effect, and this is the only placeholder in
                ' the statement.
                objCommand.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If

            ' The ORDER BY sits inside the subquery and ROWNUM is applied outside it. In Oracle,
            ' ROWNUM in the same query as ORDER BY would number rows before sorting, so moving the
            ' cap inward would return an arbitrary 50 instead of the first 50 alphabetically.
            strSql += " order by PCC_DESC "
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"

            objCommand.CommandText = strSql

            ' Load reads every row before the Using block closes the reader, and the reader must
            ' be closed before the connection is.
            Using rdr = objCommand.ExecuteReader()
                objDataTable.Load(rdr)
            End Using

            ' The connection is closed only on the success path; the Finally block disposes it on
            ' every path, including the early Return and the error path.
            con.Close()

            Return objDataTable

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of throwing means the caller never sees the exception
            ' itself, only the entry written to the log just above.
            Return Nothing


        Finally
            ' Finally runs after either Return, so the command and connection are released whether
            ' the query succeeded or failed.
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Uses the same search, sort and 50-row cap as GetProCategories, applied to active CUSTOMER
    ''' rows and returning CU_CODE and CUC_NAME. It returns an empty table when nothing matches and
    ''' Nothing after a logged error.
    ''' </summary>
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

            ' A Nothing or blank search adds no filter, so the first 50 active customers by name
            ' are returned.
            If Len(Trim(Searchval)) > 0 Then
                strSql += " and CUC_NAME like ? "
                ' The pattern is the trimmed, upper-cased term inside % wildcards, bound to the
                ' single positional placeholder.
                objCommand.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If

            strSql += " order by CUC_NAME "
            ' The cap wraps the sorted query so that the 50 rows kept are the first 50 by
            ' CUC_NAME.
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
            ' Nothing, not an empty table, signals failure here as in the other search methods.
            Return Nothing


        Finally
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Uses the same search, sort and 50-row cap as the two methods above, applied to active
    ''' schememast rows and returning sc_code and scc_desc.
    ''' </summary>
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

            ' A blank or Nothing search returns the first 50 active schemes by description without
            ' filtering.
            If Len(Trim(Searchval)) > 0 Then
                strSql += " and scc_desc like ? "
                objCommand.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If

            strSql += " order by scc_desc "
            ' Sorting happens before ROWNUM is applied, so the cap keeps the alphabetically first
            ' 50 schemes.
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
            ' On failure the error is logged and Nothing is returned, so callers cannot tell the
            ' cause from the return value.
            Return Nothing


        Finally
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

#End Region

#Region "Param"

    ''' <summary>
    ''' Saves the settings carried by SaveDto and logs the change from _ApplogDTO, all in one
    ''' transaction. It returns True only after the commit. Any exception rolls back every
    ''' statement, is logged, and makes the method return False instead of propagating. An update
    ''' that matches zero rows does not raise an error, so True does not prove that every table had
    ''' a row to change.
    ''' </summary>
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
            ' Every statement below runs on this transaction. OleDb requires the command's
            ' Transaction to be set while the connection has a pending transaction, so this
            ' assignment must stay before the first Execute call.
            tran = con.BeginTransaction()
            objCommand.Transaction = tran

            ' No WHERE clause is added to this statement, so every row of OPPARAM receives these
            ' values.
            strSql &= "UPDATE OPPARAM "
            strSql &= "SET "
            ' Each SET fragment is followed straight away by its AddWithValue call. Because OleDb
            ' binds ? by position, that pairing keeps the parameter list in placeholder order, and
            ' a column inserted anywhere must keep its fragment and parameter together. Values are
            ' joined to "" so they are sent as strings, and a Nothing property becomes an empty
            ' string.
            strSql &= "  opc_visit_graceminutes=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_VISIT_GRACEMINUTES)
            strSql &= "  opc_newregtype=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_NEWREGTYPE)
            strSql &= "  opc_patnamesplit=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PATNAMESPLIT)
            strSql &= "  opc_admisschk=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ADMISSCHK)
            strSql &= "  opc_tokenentry=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_TOKENENTRY)
            strSql &= "  opc_print=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PRINT)
            strSql &= "  OPPARAM.OPC_CHAR=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_CHAR)
            strSql &= "  OPPARAM.OPN_BACKDAYS=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_BACKDAYS)
            strSql &= "  OPPARAM.OPC_PTCODE=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PTCODE)
            ' The date is formatted with the invariant culture and read back with a to_date mask
            ' of the same shape, so the server's and client's culture settings do not matter. For
            ' example, the fifth of March is sent as "05/03/" followed by the year. In .NET, MM is
            ' the month; in the Oracle mask, MM is also the month.
            strSql &= "  OPPARAM.OPD_MINDOB=to_date(?,'dd/MM/yyyy')," '--Minimum DOB Date
            objCommand.Parameters.AddWithValue("?", SaveDto.OPD_MINDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            strSql &= "  OPPARAM.OPN_LASTVISIT=?," '--Consider Last Visit Details
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_LASTVISIT)
            strSql &= "  OPPARAM.OPC_RECPORT=?," '--receipt port
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_RECPORT)
            strSql &= "  Opparam.opc_rentype=?," '--Re-Registration Takes As New 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_RENTYPE)
            strSql &= "  OPPARAM.OPC_REGCODE=?," '--registration priority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_REGCODE)
            strSql &= "  OPPARAM.OPC_CONCODE=?," '--consultation priority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_CONCODE)
            strSql &= "  OPPARAM.OPC_RENCODE=?," '--Re-Registration priority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_RENCODE)
            strSql &= "  OPPARAM.OPC_ADVCODE=?," '--advance booking  priority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ADVCODE)
            strSql &= "  OPPARAM.OPC_SPLCODE=?," '--special clinic payment
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_SPLCODE)
            strSql &= "  OPPARAM.OPC_MLCCODE=?," '--MLC Priority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MLCCODE)
            strSql &= "  OPPARAM.OPC_MODIFYCONSULT=?," '--modify consultation details
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYCONSULT)
            strSql &= "  OPPARAM.OPC_MODIFYADVBOOK=?," '--modify advance BOOKING
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYADVBOOK)
            strSql &= "  OPPARAM.OPC_MODIFYSPLFEE=?," '--modify special clinic b fee
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYSPLFEE)
            strSql &= "  OPPARAM.OPC_MODIFYADMFEES=?," '--modify admission fees
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYADMFEES)
            strSql &= "  OPC_BILLPRINT=?," '--print bill for modification
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLPRINT)
            strSql &= "  OPC_BILLPORT=?," '--Bill Printing Port
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLPORT)
            strSql &= "  OPN_FORWARD=?," '--Forward Movement
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_FORWARD)
            strSql &= "  OPN_BACKWARD=?," '--Backward Movement
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_BACKWARD)
            strSql &= "  opc_billform=?," '--Bill Form 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLFORM)
            strSql &= "  OPC_PREPRINT =?," '--Pre-Printed Receipt Format
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PREPRINT)
            strSql &= "  OPC_RECPRINT=?," '--Receipt Printing Required
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_RECPRINT)
            strSql &= "  OPN_FORWREC=?," '--Forward Movement
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_FORWREC)
            strSql &= "  OPN_BACKREC=?," '--Backward Movement
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_BACKREC)
            strSql &= "  OPC_RECFORM=?," '--Receipt Form
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_RECFORM)
            strSql &= "  opc_prerec=?," '--Default Bill for Pre-Reg,Consultation
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PREREC)
            strSql &= "  OPC_BILLSL=?," '--Bill Serial Number
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLSL)
            strSql &= "  OPC_LISTALL=?," '--List all pending Receipt
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_LISTALL)
            strSql &= "  OPC_DOCVISIT=?," '--Doctor wise search for Visit
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_DOCVISIT)
            strSql &= "  OPC_ACCEPTAUTHORITY=?," '--Accept Authority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ACCEPTAUTHORITY)
            strSql &= "  OPC_MODIFYRATE_BILLING=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYRATE_BILLING)
            strSql &= "  OPPARAM.OPC_BARCODEPORT=?," '--Barcode Printing Port
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BARCODEPORT)
            strSql &= "  OPPARAM.OPC_BARCODEPRINT=?," '--Print Barcodes for Doctor /Diagnostics Visit
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BARCODEPRINT)
            strSql &= "  OPC_CROSSCODE=?," '--Consider Cr Dct Code in Registration
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_CROSSCODE)
            strSql &= "  STICKER_FW=?," '--Sticker Forward Movement 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.STICKER_FW)
            strSql &= "  STICKER_BW=?," '--Sticker Backward
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.STICKER_BW)
            strSql &= "  DOB_AUTOCAL=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.DOB_AUTOCAL)
            strSql &= "  OPC_NATION=?," '--nationality on new reg
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_NATION)
            strSql &= "  OPC_BARCODE_REGSCREEN=?," '--print barcode from reg screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BARCODE_REGSCREEN)
            strSql &= "  OPN_BILLFORWARD=?," '--Bill Forward Movement 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_BILLFORWARD)
            strSql &= "  OPN_BILLBACKWARD=?," '--Bill Backward Movement 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_BILLBACKWARD)
            strSql &= "  opc_card_regscreen=?," '--print smart card from reg screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_CARD_REGSCREEN)
            strSql &= "  OPC_AUTOCHAROUT=?," '--character out in auto popup
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_AUTOCHAROUT)
            strSql &= "  OPC_OPER=?," '--Operator Incentive 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_OPER)
            strSql &= "  OPC_THER=?," '--Therapist incentive
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_THER)
            strSql &= "  OPC_ANEST=?," '-- Anesthesia
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ANEST)
            strSql &= "  OPC_ANEST2=?," '-- anesthesia 2
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ANEST2)
            strSql &= "  OPC_MEDCCODE=?," '-- Medical coding screen enabled
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MEDCCODE)
            strSql &= "  OPC_CHIEF=?," '--chief medical officer
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_CHIEF)
            strSql &= "  OPC_1STASST=?," '--1st assistant surgeon
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_1STASST)
            strSql &= "  OPC_2NDASST=?," '--2nd assistant surgeon
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_2NDASST)
            strSql &= "  OPC_3RDASST=?," '--3rd assistant surgeon
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_3RDASST)
            strSql &= "  OPC_GUEST=?," '--guest surgeon
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_GUEST)
            strSql &= "  OPC_TOKEN_CHK=?," '--display token in check in list
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_TOKEN_CHK)
            strSql &= "  OPC_PASSREQ=?," '--Password Required for discount permission , authority
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PASSREQ)
            strSql &= "  OPC_VISITBASEDOPCREDIT=?," '--Visit Based Credit OP Bill Entry
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_VISITBASEDOPCREDIT)
            strSql &= "  OPC_PASSREQ_CONSOLIDATE=?," '--Password required while Consolidate OP Bill
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PASSREQ_CONSOLIDATE)
            strSql &= "  OPC_PAYROLL=?," '--Payroll entry required for doctor credit only
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PAYROLL)
            strSql &= "  opc_staffsccode=?," '--Scheme to be considered as Staffscheme while Adding New Reg
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_STAFFSCCODE)
            strSql &= "  opc_showimage=?," '--Display image in billing screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_SHOWIMAGE)
            ' Getauthright reads OPC_ACCEPTDISCOUNTCATEGORY, opc_acceptauthority,
            ' OPN_CROSSCONSULTDAYS and opc_newregtype back from VW_OPPARAM for the session
            ' hospital, so these values are the ones that method later returns.
            strSql &= "  OPC_ACCEPTDISCOUNTCATEGORY=?," '--Accept Discount Category in Billing
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ACCEPTDISCOUNTCATEGORY)
            strSql &= "  OPC_ALLVISITSEL_CONSOLIDATE=?," '--Select ALL Visit in Consolidate Bill Printing
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ALLVISITSEL_CONSOLIDATE)
            strSql &= "  OPC_DOCATTACH_CONSOLIDATE=?," '--Document Attach in Consolidate Bill Printing
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_DOCATTACH_CONSOLIDATE)
            strSql &= "  OPN_HOLIDAY=?," '--Consider Holiday count for Go Back While Registration
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_HOLIDAY)
            strSql &= "  OPC_PATNOGENMODE=?," '--Patient No Generated Mode
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PATNOGENMODE)
            strSql &= "  OPC_OPRECORD=?," '--OP record Linking with CR No Required
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_OPRECORD)
            strSql &= "  OPC_CHARTROOMWISE=?," '--Chart Room wise Casualty Register
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_CHARTROOMWISE)
            strSql &= "  OPC_ISSUNEW=?," '--Medical Record Issue Screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ISSUNEW)
            strSql &= "  OPC_MARKMESSAGE=?," '--Mark message
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MARKMESSAGE)
            strSql &= "  OPC_MRDYEARLYSERNO_REQ=?," '--Medical Record Yearly SERNO Required and Configurable yearly reset
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MRDYEARLYSERNO_REQ)
            strSql &= "  OPC_RESETMRDYEARLYSERNO=?," '--Reset Medical Record Yearly SERNo
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_RESETMRDYEARLYSERNO)
            strSql &= "  OPC_REGVISIT=?," '--Set Visit Based Registration List Status As 'RG' for unpaid Reg Visits
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_REGVISIT)
            strSql &= "  OPC_REGREQ_NEWREG=?," '-- Registration Required While New Reg
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_REGREQ_NEWREG)
            strSql &= "  OPC_MOBILEREQ_NEWREG=?," '--Mobile NO Required While New Reg 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_MOBILEREQ_NEWREG)
            strSql &= "  OPC_SENCITIZEN_PTCODE=?," '--Assign Patients DOB Based PtCode as Sr.Citizen 
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_SENCITIZEN_PTCODE)
            strSql &= "  OPC_DOCFEES=?," '--Display Only Doc Visit selection
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_DOCFEES)
            strSql &= "  OPC_INSCARDPATH=?," '--Insurance Path in Registration Screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_INSCARDPATH)
            strSql &= "  OPC_TAKENUSERREQ=?," '--Required Token username
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_TAKENUSERREQ)
            strSql &= "  OPC_INSCARDSAVEMODE=?," '--Insurance Card Saved As File/Database
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_INSCARDSAVEMODE)
            strSql &= "  OPN_CROSSCONSULTDAYS=?," '--Crossconsultation days incase of Slip generation
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_CROSSCONSULTDAYS)
            strSql &= "  OPC_FOREIGNSCCODE=?," '--consider foreign scheme code for scheme
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_FOREIGNSCCODE)
            strSql &= "  OPN_SENCITIZEN_AGELIMIT=?," '--Sr.Citizen Age Limit for DOB Based PtCode
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_SENCITIZEN_AGELIMIT)
            strSql &= "  OPC_ZEROBILLPDCODE=?," '--Assign Pending dispatch status for Zero bill
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_ZEROBILLPDCODE)
            ' This column is set to a literal with no placeholder, so no parameter is added for
            ' it. Adding one here would shift every later value onto the wrong column.
            strSql &= "  OPC_COLL='N',"
            strSql &= "  OPC_PATIENTIMAGEPATH=?," '--Patient Image Path
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PATIENTIMAGEPATH)
            strSql &= "  OPC_INSPAYMODE=?," '--Insurance Payment Modes
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_INSPAYMODE)
            ' This is the last SET item and has no trailing comma; a column added after it needs a
            ' comma added here.
            strSql &= "  OPC_BACKDAYSEDITMODE=?" '--Back Day Modification Is Allowed Date Wise
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BACKDAYSEDITMODE)

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
            ' The same command object is reused for each statement. Clearing the parameters after
            ' every execution makes the next statement bind from its first placeholder instead of
            ' inheriting this statement's values.
            objCommand.Parameters.Clear()

            strSql = ""
            ' Unlike OPPARAM, this update is limited to the row for the session hospital code
            ' bound at the end of the parameter list.
            strSql = "update opparam_multi set "
            strSql &= "  OPN_LAOPNO=?," '--last op of day no
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_LAOPNO)
            strSql &= "  OPN_REGFEE=?," '--registration fees
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_REGFEE)
            strSql &= "  OPN_RENFEE=?," '--re-registration fees
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_RENFEE)
            strSql &= "  OPN_ADVFEE=?," '--advance booking fees
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_ADVFEE)
            strSql &= "  OPN_SPLFEE=?," '--min special clinic fees
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_SPLFEE)
            strSql &= "  OPN_VSNO=?," '--Visit sheet no
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_VSNO)
            strSql &= "  OPN_MLC=?," '--MLC no
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_MLC)
            strSql &= "  OPN_ADVBOOK=?," '--Advance BOOKING NO
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_ADVBOOK)
            strSql &= "  OPN_PETTYNO=?," '--Petty Slip no
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_PETTYNO)
            strSql &= "  OPC_BILLOUTLET=?," 'Billing outlet
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLOUTLET)
            strSql &= "  opc_appointmentsms=?," '--appointment scheduling
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_appointmentsms)
            strSql &= "  opc_issfiletype2=?," '--file issue type2/3
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_issfiletype2)
            strSql &= "  opc_billcounter=?," '--Default billing counter as same as consultation counter
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_billcounter)
            strSql &= "  opc_patinfofromcardreader=?," '--patient information from cardreader
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_patinfofromcardreader)
            strSql &= "  opc_cptentryinbilling=?," '--CPT entry in billing screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_cptentryinbilling)
            strSql &= "  OPC_FIRST=?," '--First Name
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_FIRST)
            strSql &= "  OPC_OUCODE=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_OUCODE)
            strSql &= "  opc_sep_cashcollection=?," '--Separate Cash Collection
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_sep_cashcollection)
            strSql &= "  opc_obproccode=?," '--Observation procedure code
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_obproccode)
            strSql &= "  opc_docstopalertinterval=?," '--Doctor Stop Alert Interval
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opc_docstopalertinterval)
            strSql &= "  opc_staffcrcocode=?," '--Doctor Code to be considered for Staff OP Credit Bill
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_STAFFCRCOCODE)
            strSql &= " OPN_RENPRD=?," '--Re-Registration Period
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPN_RENPRD)
            strSql &= "  OPC_REFUNDWITHREQ=?," '-- Refund With Request
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_REFUNDWITHREQ)
            strSql &= " OPC_PTBILLFEEBACK = ?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PTBILLFEEBACK)
            ' The column and the DTO property have different names here and for the next few
            ' items, so the pairing is set only by the order of the code, not by the names.
            strSql &= " OPN_VISITCLOSEDAYS = ?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.opvisitclosedays)
            ' Getauthright returns OPC_NATIONALIDFORMAT and OPC_MOBILENOFORMAT from VW_OPPARAM, so
            ' the format strings saved here are the ones that method later reads.
            strSql &= " OPC_NATIONALIDFORMAT = ?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.NationalIdFormat)
            strSql &= " OPC_MOBILENOFORMAT = ?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.MobileNumberFormat)
            strSql &= "Opc_Rounding = ?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.Opc_Rounding)
            strSql &= "Opc_Rndtype = ?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.Opc_Rndtype)
            strSql &= "Opn_Round = ?, "
            ' This is the one value in this statement not joined to "", so it is bound with its
            ' own .NET type instead of as a string.
            objCommand.Parameters.AddWithValue("?", SaveDto.Opn_Round)
            strSql &= "OPC_BLOCKCONSOLBILLPEND = ? "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_BLOCKCONSOLBILLPEND)
            strSql = strSql & " where opparam_multi.MH_CODE=?"
            ' The hospital-code parameter comes after all the SET values because the WHERE
            ' placeholder is the last ? in the text. A missing session value becomes an empty
            ' string, which raises no error and can simply update no row.
            objCommand.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
            objCommand.Parameters.Clear()

            strSql = ""
            ' The multihospital row is chosen by the same session hospital code, and its six SET
            ' values are bound first, then the code for the WHERE clause.
            strSql = "update multihospital set "
            strSql &= "  mhc_retassamebilltype=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.mhc_retassamebilltype)
            strSql &= "  mhc_docwiseregren=?,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.mhc_docwiseregren)
            strSql &= "  MHC_DEPOSITBANKREQ=?," '--deposit with bank required
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.MHC_DEPOSITBANKREQ)
            strSql &= "  MHC_CUSTOMTOKDISP=?," '--custom token display in token issue screen
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.MHC_CUSTOMTOKDISP)
            strSql &= "  MHC_USERWISECASHCLOSE=? ,"
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.MHC_USERWISECASHCLOSE)
            ' The MHC_ADVANCEREFUNDREQ column takes its value from the DTO's
            ' AdvanceRefundWithRequest property. It is the last SET item, so it has no trailing
            ' comma.
            strSql &= " MHC_ADVANCEREFUNDREQ=? "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.AdvanceRefundWithRequest)
            strSql = strSql & " where multihospital.MH_CODE=?"
            objCommand.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
            objCommand.Parameters.Clear()

            strSql = ""
            ' This statement has no WHERE clause, so hoc_creditcardexpdt is written to every row
            ' of the hospital table, with its value sent as a string.
            strSql = "update hospital set "
            strSql &= "  hoc_creditcardexpdt=? "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.hoc_creditcardexpdt)
            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
            objCommand.Parameters.Clear()

            strSql = ""

            ' Only the counter named by the session OpCounter within the session hospital is
            ' updated. Both WHERE values are bound after the eight SET values, in the order
            ' cn_code, then opc_mhcode.
            strSql &= "UPDATE opcounter "
            strSql = strSql & "SET opcounter.bl_code       =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.bl_code)
            strSql = strSql & "  opcounter.OPC_PHOUTLET    =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PHOUTLET)
            strSql = strSql & "  opcounter.OPC_PHCOUNTER   =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PHCOUNTER)
            strSql = strSql & "  opcounter.OPC_PHBILLADD   =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.OPC_PHBILLADD)
            strSql = strSql & "  opcounter.CNC_CASHTYPE    =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.CNC_CASHTYPE)
            strSql = strSql & "  opcounter.CNC_CREDITTYPE  =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.CNC_CREDITTYPE)
            strSql = strSql & "  opcounter.CNC_COMPLITYPE  =?, "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.CNC_COMPLITYPE)
            strSql = strSql & "  opcounter.CNC_OPCREDITTYPE=? "
            objCommand.Parameters.AddWithValue("?", "" & SaveDto.CNC_OPCREDITTYPE)
            strSql = strSql & "WHERE cn_code=? "
            ' A missing OpCounter session entry is sent as an empty string; the statement then
            ' raises no error and can match no counter.
            objCommand.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("OpCounter"))
            strSql = strSql & "AND opc_mhcode=?"
            objCommand.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))

            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
            objCommand.Parameters.Clear()

            sMode = sMode & strSql

            ' The audit row is written inside the same transaction as the updates, so a failed
            ' insert also undoes every setting saved above, and a rolled-back save leaves no log
            ' entry.
            With _ApplogDTO
                ' APD_DATE is filled by the database server's SYSDATE, while APD_DOCDATE comes
                ' from the DTO. The text has 11 placeholders, matched one-to-one by the 11
                ' AddWithValue calls below in column order.
                strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  " & _
                     "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  " & _
                     ", apc_mhcode  ) VALUES ( ? , SYSDATE ,  " & "? ,to_date( ?,'dd/mm/yyyy hh:mi:ss AM'), ? , ? , ? , ? ,  " & _
                     "? , ? ,  ? , ?  )  "
                objCommand.Parameters.AddWithValue("?", "" & .APC_MODULE)
                objCommand.Parameters.AddWithValue("?", "" & .APC_DOCNO)
                ' The .NET pattern uses hh, mm and tt (12-hour hour, minutes and an invariant
                ' AM/PM), and the Oracle mask reads them with hh, mi and AM. For example, a time
                ' of 14:05:09 is sent as "02:05:09 PM" and read back as 14:05:09. Using HH here
                ' would send 14, which the 12-hour Oracle mask rejects.
                objCommand.Parameters.AddWithValue("?", .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                objCommand.Parameters.AddWithValue("?", "" & .APC_TYPE)
                objCommand.Parameters.AddWithValue("?", "" & .APC_BEFORE)
                objCommand.Parameters.AddWithValue("?", "" & .APC_ACTION)
                objCommand.Parameters.AddWithValue("?", "" & .APC_AFTER)
                objCommand.Parameters.AddWithValue("?", "" & .PT_NO)
                objCommand.Parameters.AddWithValue("?", "" & .US_CODE)
                objCommand.Parameters.AddWithValue("?", "" & .CREATED_US_CODE)
                objCommand.Parameters.AddWithValue("?", "" & .apc_mhcode)

                objCommand.CommandText = strSql
                objCommand.ExecuteNonQuery()
            End With

            ' The commit is reached only after all six statements have run without an exception,
            ' so every table above changes together or not at all.
            tran.Commit()
            con.Close()

            ' True is returned even if an update matched no rows, because ExecuteNonQuery's row
            ' counts are not checked.
            Return True

        Catch ex As Exception
            ' tran is still Nothing if the failure came before BeginTransaction, for example when
            ' the connection could not open, so rollback is attempted only when a transaction
            ' exists.
            If tran IsNot Nothing Then tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & _
                                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                                System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                                System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is logged but not rethrown, so False is the caller's only sign of
            ' failure.
            Return False

        Finally
            ' The connection is disposed on every path, so it is released even when the commit or
            ' rollback was never reached.
            objCommand.Dispose()
            con.Dispose()

        End Try

    End Function

#End Region

End Class
