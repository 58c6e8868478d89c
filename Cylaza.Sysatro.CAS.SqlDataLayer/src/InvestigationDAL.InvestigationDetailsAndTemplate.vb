' These methods read investigation requests, active labs, eGFR test results and radiology
' checklist rows from the clinical database, and save a named investigation template. Each method
' opens its own OleDb connection from AppSettings and sets the sClinicalUser prefix, which is put
' in front of some table names. Each binds values to positional "?" placeholders, so parameters
' must be added in the same order as the placeholders in the final SQL text. The hospital code
' (HoCode), user code (UserCode) and doctor code (DoCode) come from the web session, so every call
' needs a live HttpContext. On any exception each method logs through SaveTextToFile; the readers
' then return Nothing and the save returns "E".
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Web
Imports System.Web.Security
Imports System.Reflection
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core.NotesDto
Imports Cylaza.Sysatro.CAS.Core.Interface
Imports System.Data

Partial Public Class InvestigationDAL

#Region "Investigation"
    ''' <summary>
    ''' Returns the distinct investigation visits for one patient in the current session hospital,
    ''' from both oppatientinvgst and Futureinvgstreq, with the ordering doctor's name joined from
    ''' doctor, sorted by vsd_date; a Nothing Ptno is bound as an empty string.
    ''' </summary>
    Public Function GetInvestigationDetails(ByVal Ptno As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim Sql As String = ""
        Dim dtInvestgationDetails As New DataTable
        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            cmd.Connection = cn

            Sql = "select distinct opn_key,vsc_slno,do_code,doc_name,vsd_date from ("
            Sql = Sql & " select  opn_key,vsc_slno,oppatientinvgst.do_code,doc_name,vsd_date  "
            Sql = Sql & " from " & sClinicalUser & "oppatientinvgst,doctor where oppatientinvgst.do_code=doctor.do_code and pt_no=? "
            Sql = Sql & " and OPC_MHCODE=?"
            ' Parameters are added alongside the SQL piece that holds their placeholders: the
            ' first two fill the oppatientinvgst branch and the next two fill the Futureinvgstreq
            ' branch.
            cmd.Parameters.AddWithValue("?", If(Ptno, ""))
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' UNION ALL keeps both branches intact, and the outer DISTINCT then collapses rows
            ' that are identical in every selected column, whichever table they came from.
            Sql = Sql & " union all "
            Sql = Sql & " select  opn_key,vsc_slno,Futureinvgstreq.do_code,doc_name,vsd_date "
            Sql = Sql & " from " & sClinicalUser & "Futureinvgstreq,doctor where Futureinvgstreq.do_code=doctor.do_code and pt_no=? "
            Sql = Sql & " and FRC_MHCODE=?"
            cmd.Parameters.AddWithValue("?", If(Ptno, ""))
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Sql = Sql & ") order by vsd_date"
            cmd.CommandText = Sql

            ' Load reads the whole result set into the table, and the reader is closed before the
            ' connection.
            Using dR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtInvestgationDetails.Load(dR)
            End Using

            cn.Close()

            Return dtInvestgationDetails

        Catch ex As Exception
            ' Returning Nothing rather than an empty table means callers must test for Nothing to
            ' tell a failure from "no rows"; the log line also reads HttpContext.Current.Request.
            _appSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns labs whose LBC_STATUS is 'Y', ordered by description; nvl turns a null status into
    ''' 'N', so labs without a status are excluded.
    ''' </summary>
    Public Function GetExternalLab(ByVal LbCode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim Sql As String = ""
        Dim dtLabdtls As New DataTable
        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            cmd.Connection = cn

            Sql = "select LB_CODE, LBC_DESC, LBC_ALIAS, LBC_EMAIL, LBC_ADDRESS "
            Sql = Sql & " from LABMAST where nvl(LBC_STATUS,'N')='Y'  "
            ' A VB string comparison treats Nothing as equal to "", so both Nothing and "" skip
            ' the LB_CODE filter and return every active lab.
            If LbCode <> "" Then
                Sql = Sql & " AND LB_CODE=? "
                cmd.Parameters.AddWithValue("?", LbCode)
            End If
            Sql = Sql & " order by LBC_DESC "
            cmd.CommandText = Sql

            Using dR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtLabdtls.Load(dR)
            End Using

            cn.Close()

            Return dtLabdtls

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Works in two steps: it reads the eGFR procedure code configured for the session hospital,
    ''' then fetches that patient's checked results for that sub-procedure, joined to billmast for
    ''' age and sex, ordered by collection time.
    ''' </summary>
    Public Function GeteGFRResult(ByVal pt_no As String, Optional ByVal dFromdate As Date = Nothing, Optional ByVal dToDate As Date = Nothing) As DataTable
        Dim _appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim Sql As String = ""
        Dim dtEGFRDetails As New DataTable
        Dim sEGFR_PDCODE As String = ""

        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            cmd.Connection = cn

            Sql = "Select EGFR_PDCODE from " & sClinicalUser & "clinicalparam" & " where mh_code=? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            cmd.CommandText = Sql
            ' Concatenating with "" turns both "no row" and a null column into an empty string.
            sEGFR_PDCODE = cmd.ExecuteScalar & ""

            ' When no eGFR code is configured, the second query is skipped and an empty
            ' (non-Nothing) table is returned.
            If sEGFR_PDCODE.Trim <> "" Then
                ' Clears the HoCode parameter so that the result query's two placeholders bind to
                ' pt_no and the eGFR code.
                cmd.Parameters.Clear()
                Sql = "Select testresult.BMC_Slno,testresult.bmd_coll,testresult.tsc_result,testresult.tsn_result,billmast.ptn_yearage,billmast.PTC_SEX from testresult,billmast "
                Sql = Sql & " where testresult.pt_no=? and testresult.tsc_pdcodesub=? and testresult.tsc_checked='Y' and "
                cmd.Parameters.AddWithValue("?", If(pt_no, ""))
                cmd.Parameters.AddWithValue("?", sEGFR_PDCODE)
                Sql = Sql & " testresult.bmc_slno=billmast.bmc_slno "
                ' An omitted Date parameter is Nothing, that is Date.MinValue, so this checks
                ' whether a start date was passed. Without one there is no date filter at all,
                ' even if dToDate is given.
                If dFromdate <> Nothing Then
                    ' Dates are written into the SQL as dd/MM/yyyy using the invariant culture so
                    ' they match the to_date mask. The start is fixed at 00:00:00 and the end at
                    ' 23:59:59, so the end day is included in full.
                    Sql = Sql & " AND testresult.bmd_coll between to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    ' If no end date is given, the largest Date value is used, which leaves the
                    ' range open at the top.
                    Sql = Sql & " AND  to_date('" & If(dToDate = Nothing, Date.MaxValue, dToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                Sql = Sql & " order by bmd_coll "
                cmd.CommandText = Sql
                Using dR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                    dtEGFRDetails.Load(dR)
                End Using
            End If
            cn.Close()

            Return dtEGFRDetails
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the radiology procedures on one procedure request (prSlno) for a patient and doctor,
    ''' outer-joined to any saved checklist rows for the visit date. Procedures without a checklist
    ''' still appear, with null checklist columns. An empty VscSlno selects the branch keyed by
    ''' ipno; any other value selects the branch keyed by the visit serial number.
    ''' </summary>
    Public Function GetRadiologyInvgstchecklist(ByVal pt_no As String, ByVal VscSlno As String, ByVal do_code As String, ByVal prSlno As String, ByVal visitdate As Date, ByVal pccode As String, ByVal ipno As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim Sql As String = ""
        Dim dtdoctor As New DataTable
        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            cmd.Connection = cn

            If VscSlno = "" Then
                ' The Decode calls use the free-text radiologist or nurse name when the code is
                ' null or 'N', and otherwise look the name up in Doctor or Nurse. Every condition
                ' on Radiologyinvgstchecklist carries (+), including the visit-date match.
                ' Checklist rows from other dates are therefore dropped without removing the
                ' procedure. Only procedures whose group belongs to an active category of type 'R'
                ' are kept.
                Sql = "Select Distinct Pdc_Desc,Rcn_Slno,Reqdet.Pt_No,Reqdet.Visit_Slno, Radiologyinvgstchecklist.Ip_No,Reqdet.Do_Code,Reqdet.Pd_Code, " & _
                        "Radiologyinvgstchecklist.Opn_Key,Reqdet.Pr_Slno,Rcn_Order,Rcd_Date, Rcc_Plain,Rcc_Ivcontrast,Rcc_Rectalcontrast,Rcc_Oralcontrast, " & _
                        "Rcc_Mannitol,Rcc_Mhcode,Radiologyinvgstchecklist.Us_Code, Reqdet.Prn_Itemslno,Reqdet.Prc_Raddocode,Decode(Nvl(Reqdet.Prc_Raddocode,'N'),'N',Reqdet.Prc_Raddoname, " & _
                        "(Select Doc_Name From Doctor Where Doctor.Do_Code = Reqdet.Prc_Raddocode)) Doc_Name, Reqdet.Prc_RadNurcode,Decode(Nvl(Reqdet.Prc_RadNurcode,'N'),'N',Reqdet.Prc_RadNurname, " & _
                        "(Select Nr_Name From Nurse Where Nurse.Nr_Slno = Reqdet.Prc_RadNurcode)) Nur_Name,Radiologyinvgstchecklist.RCN_SLNO,RCC_PLAINREMARK, " & _
                        "RCC_IVCONTRASTREMARK, RCC_RECTALCONTRASTREMARK, RCC_ORALCONTRASTREMARK, RCC_MANNITOLREMARK From " & sClinicalUser & "Radiologyinvgstchecklist, " & _
                        "(Select Patprocdreqmst.ip_no Visit_Slno,Patprocdreqdet.Pd_Code,Patprocdreqmst.Do_Code, Patprocdreqmst.Pt_No,Patprocdreqdet.Prn_Itemslno,Patprocdreqmst.Pr_Slno, " & _
                        "Patprocdreqdet.Prc_Raddocode,Patprocdreqdet.Prc_Raddoname, Patprocdreqdet.Prc_RadNurcode,Patprocdreqdet.Prc_RadNurname From Patprocdreqmst,Patprocdreqdet " & _
                        "Where Patprocdreqmst.Pr_Slno = Patprocdreqdet.Pr_Slno And   Patprocdreqmst.Pt_No = ? And   Patprocdreqmst.Do_Code = ? " & _
                        "And   Patprocdreqmst.ip_no = ? And   Patprocdreqmst.Pr_Slno = ? ) Reqdet,Prodescription " & _
                        "Where Reqdet.Pd_Code = Prodescription.Pd_Code And   Radiologyinvgstchecklist.Pd_Code(+) = Reqdet.Pd_Code And   Radiologyinvgstchecklist.ip_no(+) = Reqdet.Visit_Slno " & _
                        "And   Radiologyinvgstchecklist.Do_Code(+) = Reqdet.Do_Code And   Radiologyinvgstchecklist.Pt_No(+) = Reqdet.Pt_No And   Radiologyinvgstchecklist.Rcn_Order(+) = Reqdet.Prn_Itemslno " & _
                        "And   Reqdet.Pt_No = ? And   Reqdet.Do_Code = ? And   Reqdet.Visit_Slno = ? And   Prodescription.Pg_Code In (Select Pg_Code From Progroup " & _
                        "Where Pc_Code In (Select Pc_Code From Procategory Where Pcc_Type = 'R' And Pcc_Status = 'Y')) And   Radiologyinvgstchecklist.Vsd_Date(+) = To_Date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                ' Seven fixed parameters in placeholder order: four for the inner request subquery
                ' (patient, doctor, ipno, request serial), then three for the outer Reqdet filters
                ' (patient, doctor, ipno).
                cmd.Parameters.AddWithValue("?", If(pt_no, ""))
                cmd.Parameters.AddWithValue("?", If(do_code, ""))
                cmd.Parameters.AddWithValue("?", If(ipno, ""))
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                cmd.Parameters.AddWithValue("?", If(pt_no, ""))
                cmd.Parameters.AddWithValue("?", If(do_code, ""))
                cmd.Parameters.AddWithValue("?", If(ipno, ""))
                ' A non-blank pccode appends a category filter whose placeholder follows the seven
                ' fixed ones, so its parameter is added last.
                If pccode.Trim <> "" Then
                    Sql = Sql & " And Prodescription.PC_CODE=? "
                    cmd.Parameters.AddWithValue("?", pccode)
                End If
                Sql = Sql & "Order By Reqdet.Pd_Code,Rcn_Order"
            Else
                ' Same query as above, except that the request is matched on
                ' Patprocdreqmst.Visit_Slno and the checklist is joined on Vsc_Slno instead of
                ' ip_no.
                Sql = "Select Distinct Pdc_Desc,Rcn_Slno,Reqdet.Pt_No,Reqdet.Visit_Slno, Radiologyinvgstchecklist.Ip_No,Reqdet.Do_Code,Reqdet.Pd_Code, " & _
                        "Radiologyinvgstchecklist.Opn_Key,Reqdet.Pr_Slno,Rcn_Order,Rcd_Date, Rcc_Plain,Rcc_Ivcontrast,Rcc_Rectalcontrast,Rcc_Oralcontrast, " & _
                        "Rcc_Mannitol,Rcc_Mhcode,Radiologyinvgstchecklist.Us_Code, Reqdet.Prn_Itemslno,Reqdet.Prc_Raddocode,Decode(Nvl(Reqdet.Prc_Raddocode,'N'),'N',Reqdet.Prc_Raddoname, " & _
                        "(Select Doc_Name From Doctor Where Doctor.Do_Code = Reqdet.Prc_Raddocode)) Doc_Name, Reqdet.Prc_RadNurcode,Decode(Nvl(Reqdet.Prc_RadNurcode,'N'),'N',Reqdet.Prc_RadNurname, " & _
                        "(Select Nr_Name From Nurse Where Nurse.Nr_Slno = Reqdet.Prc_RadNurcode)) Nur_Name,Radiologyinvgstchecklist.RCN_SLNO,RCC_PLAINREMARK, " & _
                        "RCC_IVCONTRASTREMARK, RCC_RECTALCONTRASTREMARK, RCC_ORALCONTRASTREMARK, RCC_MANNITOLREMARK From " & sClinicalUser & "Radiologyinvgstchecklist, " & _
                        "(Select Patprocdreqmst.Visit_Slno,Patprocdreqdet.Pd_Code,Patprocdreqmst.Do_Code, Patprocdreqmst.Pt_No,Patprocdreqdet.Prn_Itemslno,Patprocdreqmst.Pr_Slno, " & _
                        "Patprocdreqdet.Prc_Raddocode,Patprocdreqdet.Prc_Raddoname, Patprocdreqdet.Prc_RadNurcode,Patprocdreqdet.Prc_RadNurname From Patprocdreqmst,Patprocdreqdet " & _
                        "Where Patprocdreqmst.Pr_Slno = Patprocdreqdet.Pr_Slno And   Patprocdreqmst.Pt_No = ? And   Patprocdreqmst.Do_Code = ? " & _
                        "And   Patprocdreqmst.Visit_Slno = ? And   Patprocdreqmst.Pr_Slno = ? ) Reqdet,Prodescription " & _
                        "Where Reqdet.Pd_Code = Prodescription.Pd_Code And   Radiologyinvgstchecklist.Pd_Code(+) = Reqdet.Pd_Code And   Radiologyinvgstchecklist.Vsc_Slno(+) = Reqdet.Visit_Slno " & _
                        "And   Radiologyinvgstchecklist.Do_Code(+) = Reqdet.Do_Code And   Radiologyinvgstchecklist.Pt_No(+) = Reqdet.Pt_No And   Radiologyinvgstchecklist.Rcn_Order(+) = Reqdet.Prn_Itemslno " & _
                        "And   Reqdet.Pt_No = ? And   Reqdet.Do_Code = ? And   Reqdet.Visit_Slno = ? And   Prodescription.Pg_Code In (Select Pg_Code From Progroup " & _
                        "Where Pc_Code In (Select Pc_Code From Procategory Where Pcc_Type = 'R' And Pcc_Status = 'Y')) And   Radiologyinvgstchecklist.Vsd_Date(+) = To_Date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                cmd.Parameters.AddWithValue("?", If(pt_no, ""))
                cmd.Parameters.AddWithValue("?", If(do_code, ""))
                ' VscSlno is bound directly because this branch runs only when it is non-empty.
                cmd.Parameters.AddWithValue("?", VscSlno)
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                cmd.Parameters.AddWithValue("?", If(pt_no, ""))
                cmd.Parameters.AddWithValue("?", If(do_code, ""))
                cmd.Parameters.AddWithValue("?", VscSlno)
                If pccode.Trim <> "" Then
                    Sql = Sql & " And Prodescription.PC_CODE=? "
                    cmd.Parameters.AddWithValue("?", pccode)
                End If
                Sql = Sql & "Order By Reqdet.Pd_Code,Rcn_Order"
            End If
            cmd.CommandText = Sql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtdoctor.Load(dr)
            End Using
            cn.Close()
            Return dtdoctor
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a template inside one transaction: a header row, then one detail row per list item,
    ''' then a doctor-wise link row, all sharing a new CO_CODE. Returns "A" if a template with the
    ''' same name exists, "S" on commit and "E" after a rollback. An empty list inserts nothing but
    ''' still commits and returns "S".
    ''' </summary>
    Public Function SaveInvestigationTemplate(ByVal _InvgstDtoList As List(Of InvestigationDto), ByVal sTemplateName As String, Optional ByVal _sDocode As String = "") As String
        Dim _appSettings As New AppSettings
        Dim _ClsFun As New ClassDbFunctions
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim tran As OleDb.OleDbTransaction = Nothing
        Dim _classdbfun As New ClassDbFunctions
        Dim iCnt As Integer = 0
        Dim sQuery, sCoCode As String
        sQuery = "" : sCoCode = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            tran = cn.BeginTransaction
            cmd.Transaction = tran

            If _InvgstDtoList.Count > 0 Then
                Dim iCount As Integer
                sQuery = "Select count(Co_Code) from Commonproceduremast where Coc_Desc=?"
                ' The name is trimmed and upper-cased for both the check and the insert, so "
                ' chest " and "CHEST" count as the same template.
                cmd.Parameters.AddWithValue("?", sTemplateName.Trim.ToUpper)
                cmd.CommandText = sQuery
                iCount = cmd.ExecuteScalar
                If iCount > 0 Then
                    ' This return happens before any insert, so nothing has been written; Finally
                    ' still disposes the command and connection.
                    Return "A"
                End If
                ' The new code is used as CO_CODE, as COC_ALIAS, and as the key of every detail
                ' and link row written below.
                sCoCode = _classdbfun.GetMasterMaxNo(sTemplateName, "Commonproceduremast", "CO_CODE", 4, "")

                cmd.Parameters.Clear()
                sQuery = "Insert Into Commonproceduremast (CO_CODE, COC_DESC, COC_ALIAS, COC_STATUS, US_CODE, COD_EDDATE,COC_PRIVATEDOCODE) "
                ' COC_PRIVATEDOCODE takes the _sDocode argument, which defaults to an empty
                ' string.
                sQuery = sQuery & "Values(?,?, "
                sQuery = sQuery & "?,'Y', "
                sQuery = sQuery & "?,sysdate,?)"
                cmd.Parameters.AddWithValue("?", If(sCoCode, ""))
                cmd.Parameters.AddWithValue("?", sTemplateName.Trim.ToUpper)
                cmd.Parameters.AddWithValue("?", If(sCoCode, ""))
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                cmd.Parameters.AddWithValue("?", If(_sDocode, ""))
                cmd.CommandText = sQuery
                cmd.ExecuteNonQuery()
                For Each _Invgst As InvestigationDto In _InvgstDtoList
                    ' The counter is incremented before the insert, so list order becomes
                    ' CON_ORDER 1, 2, 3 and so on. It is concatenated into the SQL as a number,
                    ' which leaves four placeholders in this statement.
                    iCnt = iCnt + 1
                    cmd.Parameters.Clear()
                    sQuery = "Insert Into Commonproceduredetl (CO_CODE, PD_CODE, CON_QTY, COD_EDDATE, US_CODE, CON_ORDER) Values"
                    sQuery = sQuery & "(?,?, "
                    sQuery = sQuery & "?,sysdate, "
                    sQuery = sQuery & "?," & iCnt & ")"
                    cmd.Parameters.AddWithValue("?", If(sCoCode, ""))
                    cmd.Parameters.AddWithValue("?", If(_Invgst.ProcedureCode, ""))
                    ' Concatenating with "" sends the quantity as a string.
                    cmd.Parameters.AddWithValue("?", _Invgst.Quantity & "")
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    cmd.CommandText = sQuery
                    cmd.ExecuteNonQuery()
                Next

                cmd.Parameters.Clear()
                ' The link row takes the doctor from Session("DoCode"), not from _sDocode, so it
                ' and the header's COC_PRIVATEDOCODE can hold different doctors.
                sQuery = "Insert Into PROCDTEMPLATEDOCWISE(CO_CODE, DO_CODE, PDC_STATUS, US_CODE, PDD_EDDATE, MH_CODE) "
                sQuery = sQuery & "Values(?,?, "
                sQuery = sQuery & "'Y',?, sysdate,?)"
                cmd.Parameters.AddWithValue("?", If(sCoCode, ""))
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("DoCode")))
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                cmd.CommandText = sQuery
                cmd.ExecuteNonQuery()

            End If
            tran.Commit()
            cn.Close()
            Return "S"
        Catch ex As Exception
            ' tran is still Nothing if opening the connection or beginning the transaction failed,
            ' so rollback runs only for a transaction that was started.
            If tran IsNot Nothing Then tran.Rollback()
            _appSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "E"
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

End Class
