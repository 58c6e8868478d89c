' Reads and updates department-approval data for requests held in STRMEDMAST/STRMEDDETL, and reads
' unmarked issue data from SISMEDMAST/SISMEDDETL, in an Oracle database through OleDb, as part of
' the partial IndentDAL class. Every method opens its own connection from
' AppSettings.GetConnectionString and binds values to positional ? placeholders, so the order of
' AddWithValue calls must match the order of the ? marks in the SQL text. The read methods also
' refresh the class-level sClinicalUser field before querying. Each update runs one statement
' inside its own transaction. Failures are logged through SaveTextToFile and reach the caller as
' Nothing or False rather than as exceptions.
Option Strict Off
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Utilities
Imports System.Data.Common
Imports System.Data
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.HttpContext
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Configuration.ConfigurationManager
Partial Public Class IndentDAL

#Region "Department Approval"

    ''' <summary>
    ''' Returns the lines of one request that still await a department decision, with stock figures
    ''' attached. src_reqto picks the query: "S" reads store stock from pstmeddetl, and "P" reads
    ''' pharmacy outlet stock from PHAMEDDETL. Each status flag column is returned as the text
    ''' 'True' or 'False', not as a Boolean. Returns Nothing on any failure, so callers must check
    ''' for it before using the table.
    ''' </summary>
    Public Function GetDeptApproDetails(ByVal SrcSlno As String, ByVal mhcode As String, ByVal src_reqto As String, ByVal st_code As String) As System.Data.DataTable
        Dim objData As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim dtResult As New DataTable
        Dim sSQL As String = ""
        Dim whder As String = ""
        Dim slothernos As String = ""
        Dim dagflag As String = ""
        Dim cmd As OleDbCommand = New OleDbCommand
        Try
            cn.ConnectionString = objData.GetConnectionString
            cn.Open()


            ' Sets the shared sClinicalUser field on every call, so its value after this method
            ' comes from the current AppSettings.
            sClinicalUser = objData.GetClinicalUser

            cmd.Connection = cn
            ' In a central-hospital setup the request must also match the multi-hospital code. A
            ' non-empty whder later decides whether mhcode is bound, which keeps the ? count and
            ' the parameter count equal.
            If GetHospitalSettings.CentralHospital = True Then
                whder = whder & " and"
                whder = whder & "  strmedmast.SRC_MHCODE=?"
            End If

            If src_reqto = "S" Then


                ' Lines whose SRD_DEPAUTH is 'Y' or 'R' are left out, so only lines with a null,
                ' 'N', 'P' or 'D' status remain; lines with a non-zero cancelled quantity or a
                ' src_cancel flag are dropped too. MEDSTRIPS and MEDBOX treat a null or zero strip
                ' or pack count as 1; for example, strip 10 and pack 0 gives MEDBOX = 10 × 1 = 10.
                ' OUTLETSTOCK falls back to 0 when the outlet has no stock row. STORESTOCKVAL is
                ' store QOH times MRP, with a missing MRP giving 0. SRLNO numbers the distinct
                ' rows 1..n by item description.
                sSQL = "select   row_number()  over (order by x.ITC_DESC ) SRLNO ,  x.* from (  select  distinct" & _
                     "  STRMEDDETL.IT_CODE,  STRMEDDETL.SRC_SLNO,STRMEDDETL.SR_NO,STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,STRMEDDETL.SRN_REMARK ,  MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS," & _
                     "  pstmeddetl.ITN_QOH, uom.UNC_ALIAS,  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'Y','True','False') Approved," & _
                     "  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'P','True','False') Pending," & _
                     "  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'R','True','False') Rejected," & _
                     "  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'D','True','False') Deffered,NVL(MEDDESC.ITC_ASSESTITEM,'N') ITC_ASSESTITEM, " & _
                     "   DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS," & _
                     "  DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1))*DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) MEDBOX," & _
                     "  NVL(STRMEDDETL.SRC_UOMTYPE,'N')SRC_UOMTYPE,NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY)SRN_UOMQTY,  " & _
                     " NVL(      ( SELECT ITN_QOH FROM PHAMEDDETL,OUTLET        WHERE OUTLET.OU_CODE = PHAMEDDETL.OU_CODE               AND  OUTLET.OU_CODE=STRMEDMAST.OU_CODE             AND  IT_CODE=STRMEDDETL.IT_CODE                ),0) OUTLETSTOCK ,   " & _
                     " NVL((pstmeddetl.ITN_QOH * NVL( MEDDESC.ITN_MRP,0)),0) STORESTOCKVAL " & _
                     " FROM strmedmast, STRMEDDETL, MEDDESC, MEDCATEGORY, pstmeddetl, uom  " & _
                     " WHERE strmedmast.SRC_SLNO = strmeddetl.SRC_SLNO " & _
                     " and uom.UN_CODE=meddesc.UN_CODE " & _
                     " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE " & _
                     " and MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                     " and STRMEDDETL.IT_CODE=pstmeddetl.IT_CODE" & _
                     " " & whder & _
                     "  and pstmeddetl.ST_CODE(+) =strmedmast.ST_CODE   " & _
                     " AND STRMEDDETL.SRC_SLNO =?" & _
                     " AND (NVL (STRMEDDETL.SRD_DEPAUTH, 'N') NOT IN ('Y', 'R'))  " & _
                     " and Nvl(STRMEDDETL.SRN_CANQTY,0)= 0  " & _
                     " and   nvl(strmeddetl.src_cancel,'N') = 'N' order by MEDDESC.ITC_DESC)x "
                ' whder's ? comes before the SRC_SLNO ? in the text, so mhcode has to be added
                ' first. OleDb ignores the "@" names and matches parameters only by position.
                If whder <> "" Then
                    cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                End If
                cmd.Parameters.AddWithValue("@SrcSlno", If(SrcSlno, ""))


            End If

            If src_reqto = "P" Then

                ' The pharmacy variant returns PHAMEDDETL.ITN_QOH as both ITN_QOH and OUTLETSTOCK
                ' and returns STORESTOCKVAL as 0. It has no MEDSTRIPS, MEDBOX or UOM columns, so
                ' the two branches return tables of different shape. Unlike the "S" branch, it
                ' does not filter on SRN_CANQTY.
                sSQL = "select   row_number()  over (order by x.ITC_DESC ) SRLNO ,  x.* from (  " & _
                       " select  distinct   STRMEDDETL.IT_CODE, STRMEDDETL.SRC_SLNO,STRMEDDETL.SR_NO,STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,STRMEDDETL.SRN_REMARK," & _
                       "  MEDCATEGORY.MCC_DESC,MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS,PHAMEDDETL.ITN_QOH,PHAMEDDETL.ITN_QOH OUTLETSTOCK,0 STORESTOCKVAL," & _
                       "  uom.UNC_ALIAS,NVL(MEDDESC.ITC_ASSESTITEM,'N') ITC_ASSESTITEM,  " & _
                       " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'Y','True','False') Approved," & _
                       "  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'P','True','False') Pending," & _
                       "  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'R','True','False') Rejected," & _
                       "  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'D','True','False') Deffered " & _
                       " FROM strmedmast, STRMEDDETL, MEDDESC, MEDCATEGORY, pharmacy, PHAMEDDETL, " & _
                       " uom " & _
                       " WHERE(strmedmast.SRC_SLNO = strmeddetl.SRC_SLNO" & _
                       " And uom.UN_CODE = meddesc.UN_CODE)" & _
                       " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE" & _
                       " and MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                       " AND STRMEDDETL.IT_CODE=PHAMEDDETL.IT_CODE(+)" & _
                       " AND pharmacy.ph_code = ?" & _
                       "  AND pharmacy.ou_code = PHAMEDDETL.ou_code " & whder & _
                       "  AND STRMEDDETL.SRC_SLNO =? " & _
                       " and (Nvl(STRMEDDETL.SRD_DEPAUTH,'N') Not In('R','Y')) " & _
                       " and   nvl(strmeddetl.src_cancel,'N') = 'N' order by MEDDESC.ITC_DESC)x "
                ' The placeholder order in the text is pharmacy.ph_code, then the optional mhcode,
                ' then SRC_SLNO, so st_code is bound to ph_code and must be added first.
                cmd.Parameters.AddWithValue("@st_code", If(st_code, ""))
                If whder <> "" Then
                    cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                End If
                cmd.Parameters.AddWithValue("@SrcSlno", If(SrcSlno, ""))

            End If

            ' When src_reqto is neither "S" nor "P", sSQL is still empty, and ExecuteReader fails
            ' on the empty command text; the Catch then turns that into a Nothing return.
            cmd.CommandText = sSQL
            ' Load drains the reader into the DataTable before the Using block closes it, so the
            ' returned table holds no live database resources.
            Using dReader As OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(dReader)
            End Using
            ' Close runs only on success; Finally still disposes the command and connection on
            ' both the success and the failure paths.
            cn.Close()
            Return dtResult
        Catch ex As Exception
            ' The log entry includes HttpContext.Current.Request.RawUrl, so this handler expects
            ' to run inside an HTTP request.
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every line of one request, joined with its master row, outlet, pharmacy, store
    ''' parameters and item description, for checking the cancel and authorisation flags of each
    ''' line. Returns Nothing on failure.
    ''' </summary>
    Public Function GetItemApproveDetails(ByVal SrcSlno As String) As System.Data.DataTable
        Dim objData As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim dtResult As New DataTable
        Dim sSQL As String = ""
        Dim whder As String = ""
        Dim slothernos As String = ""
        Dim dagflag As String = ""
        Dim cmd As OleDbCommand = New OleDbCommand
        Try
            cn.ConnectionString = objData.GetConnectionString
            cn.Open()


            sClinicalUser = objData.GetClinicalUser

            cmd.Connection = cn

            ' The three flags are repeated up front with NVL defaults of 'N', so callers can read
            ' them without handling nulls even though the raw columns also come back through the
            ' wildcards.
            sSQL = sSQL & "SELECT  NVL(STRMEDDETL.SRC_CANCEL,'N') SRC_CANCEL,NVL(STRMEDDETL.SRD_DEPAUTH,'N') SRD_DEPAUTH,NVL(STRMEDDETL.SRD_GENAUTH,'N') SRD_GENAUTH, "
            sSQL = sSQL & " strmedmast.* ,strmeddetl.*,outlet.*,pharmacy.*,pstparam.*,meddesc.* "
            sSQL = sSQL & "  FROM strmedmast, strmeddetl, outlet ,pharmacy ,  pstparam,meddesc   "
            sSQL = sSQL & " WHERE     strmeddetl.src_slno = ? "
            sSQL = sSQL & " AND strmedmast.src_slno = STRMEDDETL.SRC_SLNO "
            sSQL = sSQL & " AND strmedmast.ou_code = outlet.ou_code "
            ' Outer joins keep a line when the master has no matching store parameter row or
            ' pharmacy code; those columns then come back null.
            sSQL = sSQL & " and  pstparam.st_code(+) = strmedmast.st_code and   PHARMACY.PH_CODE(+) = STRMEDMAST.SRC_PHACODE "
            ' The joins to outlet and meddesc are inner joins, so a line whose outlet or item is
            ' missing from those tables does not appear.
            sSQL = sSQL & " AND strmeddetl.it_code = meddesc.it_code "
            cmd.Parameters.AddWithValue("@SrcSlno", If(SrcSlno, ""))

            cmd.CommandText = sSQL
            Using dReader As OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(dReader)
            End Using
            cn.Close()
            Return dtResult
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets IAC_STATUS to 'Y' on the INTENTAUTH rows of type 'D' for this request. When multihos is
    ''' "Y", the update is limited to the given hospital code. Returns True when the statement runs
    ''' and False after logging and rolling back.
    ''' </summary>
    Public Function UpdateIndentAuthGeneralAppr(ByVal srcslno As String, ByVal multihos As String, ByVal mhcode As String) As Boolean
        Dim Trans As System.Data.OleDb.OleDbTransaction
        Dim objData As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sSQL As String
        Try

            cn.ConnectionString = objData.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The transaction covers one statement, so commit or rollback affects only this
            ' update.
            Trans = cn.BeginTransaction()
            cmd.Transaction = Trans
            sSQL = "update INTENTAUTH set INTENTAUTH.IAC_STATUS='Y' where SRC_SLNO=? and IAC_TYPE='D'"
            ' srcslno is bound before the optional mhcode because its ? comes first in the text
            ' and the Iac_Mhcode clause is appended after it.
            cmd.Parameters.AddWithValue("@srcslno", If(srcslno, ""))
            If multihos = "Y" Then
                sSQL = sSQL + " And  Iac_Mhcode = ?"
                cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            End If
            cmd.CommandText = sSQL
            ' The affected-row count is discarded, so True also comes back when no INTENTAUTH row
            ' matched.
            cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Trans is still Nothing when the failure happens before BeginTransaction, for example
            ' when the connection cannot open; the check stops Rollback from being called on
            ' Nothing.
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Resets SRD_DEPAUTH to 'N' on the STRMEDMAST master row of the request, not on detail lines.
    ''' ItCode plays no part in the statement. Returns True when the statement runs and False after
    ''' logging and rolling back.
    ''' </summary>
    Public Function updateStrmeddetlGenAppr(ByVal SrcSlno As String, ByVal ItCode As String, ByVal MultiHos As String, ByVal mhcode As String) As Boolean
        Dim Trans As System.Data.OleDb.OleDbTransaction
        Dim objData As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sSQL As String
        Try

            cn.ConnectionString = objData.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Trans = cn.BeginTransaction()
            cmd.Transaction = Trans

            ' MultiHos "Y" also requires SRC_MHCODE to match; any other value updates every master
            ' row with this serial number.
            If MultiHos = "Y" Then

                sSQL = "update strmedmast set SRD_DEPAUTH='N' where SRC_SLNO=? and SRC_MHCODE=?"
                cmd.Parameters.AddWithValue("@SrcSlno", If(SrcSlno, ""))
                cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            Else
                sSQL = "update strmedmast set SRD_DEPAUTH='N' where SRC_SLNO=?"
                cmd.Parameters.AddWithValue("@SrcSlno", If(SrcSlno, ""))
            End If
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks the request master as cancelled by setting SRC_CANCEL to 'Y'; no row is deleted.
    ''' Returns True when the statement runs and False after logging and rolling back.
    ''' </summary>
    Public Function DeleteDeptArrovalDetails(ByVal srcslno As String, ByVal multihos As String, ByVal mhcode As String) As Boolean
        Dim Trans As System.Data.OleDb.OleDbTransaction
        Dim objData As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sSQL As String
        Try

            cn.ConnectionString = objData.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Trans = cn.BeginTransaction()
            cmd.Transaction = Trans

            ' Only the master flag changes here. GetDeptApproDetails filters on the detail-level
            ' src_cancel, so it can still list this request's lines.
            sSQL = "update STRMEDMAST set STRMEDMAST.SRC_CANCEL='Y' where SRC_SLNO=?"
            cmd.Parameters.AddWithValue("@srcslno", If(srcslno, ""))
            If multihos = "Y" Then

                sSQL = sSQL & " and SRC_MHCODE=?"
                cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            End If
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Issues the same SRD_DEPAUTH='N' update on STRMEDMAST as updateStrmeddetlGenAppr, including
    ''' the optional hospital-code filter, and returns True or False on the same terms.
    ''' </summary>
    Public Function UpdateIndentAuthMasterGenAppr(ByVal srcslno As String, ByVal multihos As String, ByVal mhcode As String) As Boolean
        Dim Trans As System.Data.OleDb.OleDbTransaction
        Dim objData As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sSQL As String
        Try
            cn.ConnectionString = objData.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Trans = cn.BeginTransaction()
            cmd.Transaction = Trans

            If multihos = "Y" Then

                sSQL = "update strmedmast set SRD_DEPAUTH='N' where SRC_SLNO=? and SRC_MHCODE=?"
                cmd.Parameters.AddWithValue("@srcslno", If(srcslno, ""))
                cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            Else
                sSQL = "update strmedmast set SRD_DEPAUTH='N' where SRC_SLNO=?"
                cmd.Parameters.AddWithValue("@srcslno", If(srcslno, ""))
            End If
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

#Region "Indent Department Marking"


    ''' <summary>
    ''' Lists issue headers not yet marked and not cancelled, for the outlet held in the session,
    ''' optionally narrowed to one issue serial number. The outlet value is read from
    ''' Session("IndentOutletCode"), so the oucode argument does not reach the query. Returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function GetMasterDataForSRMarking(ByVal oucode As String, Optional ByVal reqno As String = "") As System.Data.DataTable
        Dim objData As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim dtResult As New DataTable
        Dim sSQL As String = ""
        Dim whder As String = ""
        Dim slothernos As String = ""
        Dim dagflag As String = ""
        Dim cmd As OleDbCommand = New OleDbCommand
        Try
            cn.ConnectionString = objData.GetConnectionString
            cn.Open()


            sClinicalUser = objData.GetClinicalUser

            cmd.Connection = cn

            ' SLNO counts down by serial number, but the final ORDER BY sorts by issue date and
            ' number, so SLNO need not rise in display order. For example, an older issue with the
            ' higher serial gets SLNO 1 yet is listed after newer-dated rows.
            sSQL = "   SELECT ROW_NUMBER() OVER(ORDER BY SIC_SLNO DESC) AS SLNO , "
            sSQL += "  SISMEDMAST.SIC_SLNO REQNO, "
            sSQL += "  SISMEDMAST.SI_NO ISSUENO , "
            sSQL += "  TO_CHAR (SISMEDMAST.SID_DATE, 'dd/MM/yyyy') ISSUEDATE, "
            sSQL += "  INITCAP(SISMEDMAST.SIC_ISSUEDBY) ISSUEDBY, "
            sSQL += "  INITCAP(SISMEDMAST.SIC_RECVDBY) RECEIVEDBY, "
            sSQL += "  SISMEDMAST.SIC_MARK MARK, "
            sSQL += "  SISMEDMAST.OU_CODE, "
            sSQL += "  INITCAP(PSTPARAM.PSC_DESC) PSC_DESC,  "
            ' In central-hospital mode, Clinic holds the multi-hospital description for the
            ' issue's code; otherwise it holds the single HOSPITAL name. Either way it is
            ' title-cased.
            If GetHospitalSettings.CentralHospital = True Then
                sSQL += " (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE MULTIHOSPITAL.MH_CODE=SISMEDMAST.SIC_MHCODE ) Clinic, "
            Else
                sSQL += " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) Clinic, "
            End If
            ' Finds the request number through the issue lines' SR_NO, which holds the request's
            ' SRC_SLNO. The grouping collapses repeats, so all lines of one issue are expected to
            ' lead to one SR_NO; otherwise the scalar subquery raises an error and the method
            ' returns Nothing.
            sSQL += " ( SELECT STRMEDMAST.SR_NO FROM STRMEDMAST,SISMEDDETL WHERE STRMEDMAST.SRC_SLNO=SISMEDDETL.SR_NO  "
            sSQL += "   AND SISMEDDETL.SIC_SLNO=SISMEDMAST.SIC_SLNO GROUP BY STRMEDMAST.SR_NO  ) SR_NO "
            sSQL += "  FROM SISMEDMAST, "
            sSQL += "  PSTPARAM "
            ' A null mark or cancel flag on the header counts as 'N', so newly created headers
            ' qualify.
            sSQL += "  WHERE NVL(SISMEDMAST.SIC_MARK,'N' )  = 'N' "
            sSQL += "  AND NVL (SISMEDMAST.SIC_CANCEL, 'N') = 'N' "
            sSQL += "  AND SISMEDMAST.OU_CODE = ? "
            ' Binding here, right after the OU_CODE ?, keeps this value first; the subquery that
            ' follows has no placeholder. A missing session value becomes an empty string.
            cmd.Parameters.AddWithValue("@oucode", CStr(If(HttpContext.Current.Session("IndentOutletCode"), "")))
            ' The detail subquery compares SIC_MARK to 'N' without NVL, so a header whose lines
            ' all have a null mark is left out, even though the header itself uses NVL.
            sSQL += "  AND SISMEDMAST.SIC_SLNO  IN ( SELECT SIC_SLNO FROM SISMEDDETL WHERE NVL(SIC_CANCEL,'N')='N' AND SIC_MARK='N' ) "
            sSQL += "  AND PSTPARAM.ST_CODE=SISMEDMAST.ST_CODE "

            ' reqno defaults to "", which skips the filter. Its ? is last in the text, so its
            ' parameter is added last.
            If reqno.Length > 0 Then
                sSQL += "  AND SISMEDMAST.SIC_SLNO =?"
                cmd.Parameters.AddWithValue("@reqno", reqno)
            End If
            sSQL += " ORDER BY SISMEDMAST.SID_DATE,SISMEDMAST.SI_NO "


            cmd.CommandText = sSQL
            Using dreader As OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(dreader)
            End Using
            cn.Close()
            Return dtResult
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the unmarked lines of one issue with item and category descriptions, numbered by
    ''' SIN_ORDER, for marking one at a time. Returns Nothing on failure.
    ''' </summary>
    Public Function GetChildDataForSRMarkingBySlNo(ByVal SIC_SLNO As String) As System.Data.DataTable
        Dim objData As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim dtResult As New DataTable
        Dim sSQL As String = ""
        Dim whder As String = ""
        Dim slothernos As String = ""
        Dim dagflag As String = ""
        Dim cmd As OleDbCommand = New OleDbCommand
        Try
            cn.ConnectionString = objData.GetConnectionString
            cn.Open()
            sClinicalUser = objData.GetClinicalUser
            cmd.Connection = cn

            ' Slno follows SIN_ORDER, the same key as the final ORDER BY, so the numbers run 1..n
            ' in display order.
            sSQL = "SELECT ROW_NUMBER() OVER( ORDER BY SISMEDDETL.SIN_ORDER) AS Slno,  SISMEDDETL.SIC_SLNO,MEDCATEGORY.MCC_ALIAS,MEDDESC.ITC_ALIAS,Initcap(MEDCATEGORY.MCC_DESC) MCC_DESC, "
            sSQL += "   SISMEDDETL.ITC_BATCHNO,TO_CHAR(SISMEDDETL.ITD_EXPDATE,'dd/mm/yyyy') AS ITD_EXPDATE,  "
            ' Quantity and MRP are rounded to two decimals, and the expiry date comes back as
            ' dd/mm/yyyy text, so callers get display values rather than raw numbers and dates.
            sSQL += "   round( SISMEDDETL.SIN_QTY ,2 )SIN_QTY ,  round(SISMEDDETL.ITN_MRP,2)ITN_MRP ,SISMEDDETL.SIC_MARK,  SISMEDDETL.itc_doctype, SISMEDDETL.itc_docno,SISMEDDETL.it_code,SISMEDDETL.itc_slno,Initcap(MEDDESC.ITC_DESC) ITC_DESC,SISMEDDETL.SIN_ORDER "
            sSQL += " FROM  SISMEDDETL, MEDDESC, MEDCATEGORY "
            sSQL += " WHERE ( MEDDESC.IT_CODE = SISMEDDETL.IT_CODE )  AND ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) AND "
            ' Unlike the master query's subquery, NVL here treats a null SIC_MARK as unmarked, so
            ' such lines are still returned.
            sSQL += "  SISMEDDETL.SIC_SLNO = ? and nvl(SISMEDDETL.sic_mark,'N')='N' "
            cmd.Parameters.AddWithValue("@SIC_SLNO", If(SIC_SLNO, ""))
            sSQL += " ORDER BY SISMEDDETL.SIN_ORDER"

            cmd.CommandText = sSQL
            Using dreader As OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(dreader)
            End Using
            cn.Close()
            Return dtResult
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


#End Region

#Region "Indent Quality Marking"

#End Region

End Class
