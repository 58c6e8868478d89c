' Reads and updates blood bank data in an Oracle database through OLE DB: today's cross-matches
' for printing, procedures by module or outlet, outlets, patient procedure requests, donor
' checklist questions and answers, expired stock bags, and one update of a blood request header.
' Each read method opens its own connection from AppSettings.GetConnectionString, builds SQL text
' with positional ? placeholders, binds values in placeholder order, loads the reader into a new
' DataTable and disposes the command and connection in Finally. On any exception the read methods
' log through AppSettings.SaveTextToFile and return Nothing, and the update returns False, so
' callers test the result rather than catch. No state is shared between calls and no call order is
' required.
#Region "Imports"

Imports System.Data.OleDb
Imports System.Web
#End Region

Partial Public Class BloodBankDAL


    ''' <summary>
    ''' Returns blood group alias, processing day, bag number and processor for cross-matches
    ''' processed today whose bag is in stock detail with issued status 'A' for the given hospital
    ''' code.
    ''' </summary>
    Public Function GetCrossMatchDataForPrint(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = "SELECT "
            ' TRUNC strips the time part, so ProcessDate holds only the day.
            sSQL = sSQL & " G.BGC_ALIAS BloodGroup, TRUNC( C.BBCM_PROCESSEDDATE) ProcessDate,C.BBCM_BAGNO,C.BBCM_PROCESSEDBY "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & " BLOODBANKCROSSMATCH C, BLOODCOMPONENTSTOCKDETAIL D,  "
            sSQL = sSQL & " BLOODGROUP G"
            sSQL = sSQL & " WHERE "
            ' The cross-match row is linked to stock by final bag number, and the hospital filter
            ' applies to the stock detail row.
            sSQL = sSQL & " D.BCSD_FINALBAGNO = C.BBCM_BAGNO and D.BCSD_ISSUEDSTATUS='A'  and D.MH_CODE=?  "
            sSQL = sSQL & " AND G.BG_CODE = D.BCSH_BG_CODE "
            ' SYSDATE is the database server's clock, so "today" follows the database date, not
            ' the web server's.
            sSQL = sSQL & " AND TRUNC(C.BBCM_PROCESSEDDATE)=TRUNC(SYSDATE)"

            cmd.CommandText = sSQL
            ' OLE DB ignores the parameter name and binds by position, so this value fills the
            ' single ? above; If(MHCODE, "") binds an empty string when Nothing is passed.
            cmd.Parameters.AddWithValue("@MHCODE", If(MHCODE, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using

            Return dtData
        Catch ex As Exception
            ' Failures of connecting, SQL or binding all land here; the error is logged and
            ' Nothing is returned instead of rethrowing.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements, so the connection is disposed on both
            ' success and failure paths.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists procedures for a module, narrowed by optional outlet, description word and procedure
    ''' code; the "PT" module reads the procedure view directly, while any other module goes through
    ''' the module mapping table.
    ''' </summary>
    Public Function GetModuleBasedProcedures(ByVal _Module As String, Optional ByVal Word As String = "", Optional ByVal ouCode As String = "", Optional ByVal MHCODE As String = "",
    Optional ByVal sPdcode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            ' For "PT" there is no module filter, and PD_CODE is returned twice, once aliased as
            ' MPC_PD_CODE, so both branches yield the same three columns.
            If _Module = "PT" Then
                sSQL = " SELECT P.PD_CODE MPC_PD_CODE, P.PDC_DESC,P.PD_CODE "
                sSQL = sSQL & "  FROM VW_prodescription P where P.MH_CODE=? "
                cmd.Parameters.AddWithValue("@MHCODE", If(MHCODE, ""))
            Else
                ' Only mappings with MPC_STATUS 'Y' count, and the module code is trimmed before
                ' binding.
                sSQL = " SELECT MP.MPC_PD_CODE, P.PDC_DESC,P.PD_CODE "
                sSQL = sSQL & "  FROM MODPROCMAPPING MP,vw_prodescription P"
                sSQL = sSQL & " WHERE MP.MPC_STATUS = 'Y' AND MP.MPC_PD_CODE = P.PD_CODE AND P.MH_CODE=? "
                sSQL = sSQL & " and MP.MPC_CMODULE=?"
                cmd.Parameters.AddWithValue("@MHCODE", If(MHCODE, ""))
                cmd.Parameters.AddWithValue("@Module", _Module.Trim())
            End If
            ' Optional filters are appended and bound in the same order, which keeps text and
            ' parameters aligned. Example: _Module "LAB", ouCode " OU1 ", Word "blood" binds
            ' MHCODE, "LAB", "OU1", "%BLOOD%".
            If ouCode.Trim.Length > 0 Then
                sSQL = sSQL & " and P.OU_CODE=?"
                cmd.Parameters.AddWithValue("@OuCode", ouCode.Trim)
            End If

            If Word.Trim.Length > 0 Then
                ' Both sides are upper-cased, so the word search ignores case and matches anywhere
                ' in the description.
                sSQL = sSQL & " and  UPPER(P.PDC_DESC) LIKE ? "
                cmd.Parameters.AddWithValue("@Word", "%" & Word.Trim.ToUpper & "%")
            End If

            ' Unlike the other filters, the procedure code is compared and bound without trimming.
            If sPdcode <> "" Then
                sSQL = sSQL & " and P.PD_CODE=?"
                cmd.Parameters.AddWithValue("@PdCode", sPdcode)
            End If
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using

            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' GetProOutLet
    ''' </summary>
    ''' <param name="ProCode">Procedure code</param>
    ''' <returns>data table,if success. Nothing if fail</returns>
    ''' <remarks></remarks>

    Public Function GetProOutLet(ByVal ProCode As String, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Dim st As String = ""

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            ' Returns each distinct outlet code at which the given procedure code appears in the
            ' procedure view.
            sSQL = "  select distinct(PM.OU_CODE) OU_CODE from vw_prodescription PM where PM.PD_CODE=?"
            cmd.CommandText = sSQL
            ' Passing Nothing as ProCode makes ToString throw, which the Catch turns into a logged
            ' Nothing result.
            cmd.Parameters.AddWithValue("@ProCode", ProCode.ToString.Trim)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using

            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of outlets joined to their bill counters, optionally narrowed by a
    ''' caller-supplied condition.
    ''' </summary>
    Public Function GetAllOutLets(Optional ByVal _FIlter As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Dim st As String = ""

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            sSQL = " select * from outlet, billcounter where BILLCOUNTER.OU_CODE=OUTLET.OU_CODE   "
            If _FIlter.Trim.Length > 0 Then
                ' The filter is appended verbatim as SQL text after "and", so it must be a
                ' complete condition on OUTLET or BILLCOUNTER columns; it is not bound as a
                ' parameter.
                sSQL = sSQL & " and " & _FIlter.Trim
            End If
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using

            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#Region "Component Requisition"
    ''' <summary>
    ''' Get all Saved General/Medical  data for the Sent Patient No , module .
    ''' </summary>
    ''' <param name="_PtNo">Patient No</param>
    ''' <returns>data table,if success. Nothing if fail</returns>
    Public Function GetMasterDataByPatientNo(ByVal _PtNo As String, ByVal _Module As String, ByVal MHCODE As String) As DataTable
        Dim objDatatable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            ' Slno numbers rows by request number descending, while the final ORDER BY sorts by
            ' procedure date, so Slno need not run 1, 2, 3 down the returned rows.
            sSQL = "   SELECT ROW_NUMBER() OVER(ORDER BY PR_SLNO DESC) AS Slno,  "
            sSQL = sSQL & "         PR_SLNO AS ReqNo, DO_CODE AS DoctorCode,    "
            sSQL = sSQL & "        (SELECT  "
            sSQL = sSQL & "             DOC_NAME  "
            sSQL = sSQL & "            FROM DOCTOR  "
            ' Correlated subqueries fetch the doctor name and outlet description per row; a
            ' missing doctor or outlet yields a null name instead of dropping the request.
            sSQL = sSQL & "            WHERE DOCTOR.DO_CODE = PATPROCDREQMST.DO_CODE) AS DoctorName ,LB_CODE AS OutletCode, "
            sSQL = sSQL & "            (SELECT  "
            sSQL = sSQL & "              OUC_DESC "
            sSQL = sSQL & "    FROM outlet    "
            ' The date is formatted as text in 12-hour time with an AM/PM marker, and a null
            ' cancel flag is reported as 'N'.
            sSQL = sSQL & "             WHERE outlet.OU_CODE = PATPROCDREQMST.LB_CODE) AS OutletName,to_char(PRD_DATE , 'dd/MM/yyyy hh:mi:ss AM') AS ProcedureDate,nvl(PRC_CANCEL,'N') PRC_CANCEL "
            sSQL = sSQL & "           FROM PATPROCDREQMST  "
            sSQL = sSQL & "             WHERE Pt_No = ? and PRC_MODULE=? "
            ' Requests flagged 'C' are left out, while null flags count as 'N' and are kept.
            sSQL = sSQL & "             AND nvl(PRC_CANCEL,'N') <> 'C' ORDER BY PRD_DATE DESC "

            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@PtNo", If(_PtNo, ""))
            ' _Module.Trim throws when the module is Nothing, so that input ends in the Catch and
            ' returns Nothing.
            cmd.Parameters.AddWithValue("@Module", _Module.Trim)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                objDatatable.Load(dr)
            End Using
            Return objDatatable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns checklist questions for a module in CCN_ORDERNO order; mode selects which: "" gives
    ''' all active questions, "P" only those with saved data for the donor, "E" both combined.
    ''' </summary>
    Public Function GetDonorQuestionnaire(ByVal ModuleCode As String, ByVal MHCODE As String, Optional ByVal DonorNo As String = "", Optional ByVal mode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' In this mode the donor number is not bound, only the module code.
            If mode = "" Then
                sSQL = "SELECT "
                sSQL = sSQL & "  CCN_SLNO,CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER,CCC_YESQUEST,CCC_NOQUEST,CCN_ORDERNO,CCC_CONTROLTYPE,CCC_STATUS,CCC_DESCREGLANG   "
                sSQL = sSQL & " FROM "
                sSQL = sSQL & " COMMONCHECKLIST  "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & "  CCC_MODULECODE = ? "
                sSQL = sSQL & " AND CCC_STATUS = 'Y'   "
                sSQL = sSQL & " ORDER BY CCN_ORDERNO"
                cmd.Parameters.AddWithValue("@ModuleCode", If(ModuleCode, ""))
            ElseIf mode = "P" Then
                sSQL = sSQL & "SELECT COMMONCHECKLIST.CCN_SLNO, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_DESC, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_GENDERTYPE, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_ANSWER, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_YESQUEST, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_NOQUEST, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCN_ORDERNO, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_CONTROLTYPE, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_STATUS, COMMONCHECKLIST.CCC_DESCREGLANG "
                sSQL = sSQL & "  FROM COMMONCHECKLIST, "
                sSQL = sSQL & "  COMMONCHECKLISTDATA "
                sSQL = sSQL & "   WHERE CCC_MODULECODE        = ? "
                sSQL = sSQL & "   AND DNC_CODE                =?   "
                sSQL = sSQL & "  AND COMMONCHECKLIST.CCN_SLNO=COMMONCHECKLISTDATA.CCN_SLNO "
                sSQL = sSQL & "   ORDER BY CCN_ORDERNO"
                cmd.Parameters.AddWithValue("@ModuleCode", If(ModuleCode, ""))
                cmd.Parameters.AddWithValue("@DonorNo", If(DonorNo, ""))
            ElseIf mode = "E" Then
                sSQL = sSQL & "SELECT COMMONCHECKLIST.CCN_SLNO, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_DESC, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_GENDERTYPE, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_ANSWER, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_YESQUEST, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_NOQUEST, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCN_ORDERNO, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_CONTROLTYPE, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_STATUS, COMMONCHECKLIST.CCC_DESCREGLANG "
                sSQL = sSQL & "FROM COMMONCHECKLIST, "
                sSQL = sSQL & "  COMMONCHECKLISTDATA "
                sSQL = sSQL & "WHERE CCC_MODULECODE        =? "
                sSQL = sSQL & "AND DNC_CODE                =?   "
                sSQL = sSQL & "AND COMMONCHECKLIST.CCN_SLNO=COMMONCHECKLISTDATA.CCN_SLNO "
                ' The single ORDER BY at the end sorts the combined UNION result, not just the
                ' second SELECT.
                sSQL = sSQL & "UNION "
                sSQL = sSQL & "SELECT DISTINCT COMMONCHECKLIST.CCN_SLNO, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_DESC, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_GENDERTYPE, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_ANSWER, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_YESQUEST, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_NOQUEST, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCN_ORDERNO, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_CONTROLTYPE, "
                sSQL = sSQL & "  COMMONCHECKLIST.CCC_STATUS ,COMMONCHECKLIST.CCC_DESCREGLANG "
                sSQL = sSQL & "FROM COMMONCHECKLIST "
                sSQL = sSQL & "WHERE CCC_MODULECODE = ? "
                sSQL = sSQL & "AND CCC_STATUS       = 'Y' "
                sSQL = sSQL & "ORDER BY CCN_ORDERNO"
                ' The module code is bound twice because the SQL has two module placeholders, and
                ' the binding order module, donor, module matches the three ? marks.
                cmd.Parameters.AddWithValue("@ModuleCode1", If(ModuleCode, ""))
                cmd.Parameters.AddWithValue("@DonorNo", If(DonorNo, ""))
                cmd.Parameters.AddWithValue("@ModuleCode2", If(ModuleCode, ""))
            End If
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using

            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the saved checklist answers for one donor together with each question's control
    ''' type, ordered by question serial number.
    ''' </summary>
    Public Function GetChildQuestionnaireValues(ByVal DonorNo As Object, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSQL = "SELECT "
            sSQL = sSQL & "  CLD.CCN_SLNO,CLD.DNC_CODE, CLD.MODULECODE, CLD.CCC_ANSWER,CLD.CCC_YESANS,CLD.CCC_NOANS,CL.CCC_CONTROLTYPE "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & " COMMONCHECKLISTDATA CLD,COMMONCHECKLIST CL  "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " DNC_CODE = ?   "
            sSQL = sSQL & "   AND CLD.CCN_SLNO=CL.CCN_SLNO"
            sSQL = sSQL & " ORDER BY CCN_SLNO"

            cmd.CommandText = sSQL
            ' Convert.ToString accepts any object, so a numeric donor number is bound as text and
            ' Nothing becomes an empty string.
            cmd.Parameters.AddWithValue("@DonorNo", Convert.ToString(DonorNo))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using

            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' GetExpiryBagsDT
    ''' </summary>
    ''' <param name="MHCODE">Hospital Code</param>
    ''' <returns>dataTable,If Success,Nothing,If error occures</returns>
    ''' <remarks>Get Expiry Bags DT</remarks>
    ''' 
    Public Function GetExpiryBagsDT(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtData As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The query aggregates without GROUP BY, so it always returns exactly one row, with
            ' constant SortOrder 1 and ExpiryStatus 'ARE' alongside the count and bag list.
            sSQL = "  SELECT 1 SortOrder, "
            sSQL = sSQL & "       COUNT (D.BCSD_FINALBAGNO) BagCNTs, "
            sSQL = sSQL & "       'ARE' ExpiryStatus, "
            ' XMLAGG joins each trimmed bag number followed by a comma, and SUBSTR keeps
            ' everything before the last comma. Example: bags B1 and B2 give "B1,B2,", the last
            ' comma is at 6, so Bags becomes "B1,B2".
            sSQL = sSQL & "       SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , ',', -1)-1) "
            sSQL = sSQL & "          Bags "
            sSQL = sSQL & "  FROM BloodComponentStockDetail D "
            ' Only bags not yet issued (status 'N') whose expiry day is today or earlier are
            ' counted; with none, BagCNTs is 0 and Bags is null.
            sSQL = sSQL & " WHERE     D.BCSD_ISSUEDSTATUS = 'N' and D.MH_CODE=?  "
            sSQL = sSQL & "       AND TRUNC (D.BCSH_EXPIRYDATE) <= TRUNC (SYSDATE)  "

            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@MHCODE", If(MHCODE, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtData.Load(dr)
            End Using
            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets the processing status and remarks on one blood request header within a transaction;
    ''' Data must hold the keys "ProcessStat", "Remarks" and "RequestCode".
    ''' </summary>
    Public Function UpdateStausPendingRequest(ByVal Data As Generic.Dictionary(Of String, String), ByVal MHCODE As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim con As New OleDbConnection
        Dim sSQL As String = ""

        ' Opening the connection and starting the transaction happen before Try, so failures there
        ' propagate to the caller instead of returning False.
        con.ConnectionString = objAppSettings.GetConnectionString()
        con.Open()
        cmd.Connection = con
        trans = con.BeginTransaction
        cmd.Transaction = trans
        Try
            sSQL = "UPDATE BLOODREQUESTHDR SET "
            sSQL = sSQL & " BR_UNDERPROCESS=?, "
            sSQL = sSQL & " BR_REMARKS =? "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & "  BR_CODE=? and MH_CODE=? "
            cmd.CommandText = sSQL
            ' A missing dictionary key or a Nothing value throws here, inside Try, which leads to
            ' rollback and False.
            cmd.Parameters.AddWithValue("@ProcessStat", Data("ProcessStat").Trim.ToString())
            ' Remarks is bound as LongVarChar with an explicit type so long remark text is sent as
            ' a long character value; the empty name is fine because binding is positional.
            Dim param1 As New OleDbParameter("", OleDbType.LongVarChar)
            param1.Value = Data("Remarks").Trim.ToString()
            cmd.Parameters.Add(param1)
            cmd.Parameters.AddWithValue("@RequestCode", Data("RequestCode").Trim.ToString())
            cmd.Parameters.AddWithValue("@MHCODE", If(MHCODE, ""))
            Dim i As Integer
            ' True means the update ran and committed, not that a row matched; the affected row
            ' count is not compared.
            i = cmd.ExecuteNonQuery()
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            ' Rollback undoes the uncommitted update before the method reports False.
            trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
