' Outpatient visit and billing data access against an Oracle database through OleDb, with
' positional "?" parameters. Each function opens its own connection from the AppSettings
' connection string, runs its SQL and disposes the command and connection in Finally. On any
' exception it logs through SaveTextToFile and returns a fallback: False, 0, "N", an empty table
' or Nothing, depending on the function. Only DirectBill writes: it creates a visit key and its
' doctor row in one transaction, and GetPatientVisitDetails later lists such unbilled keys. The
' catch blocks read HttpContext.Current.Request, and DirectBill and GetVisitReqFromOpparm also
' read Session values, so these calls expect a live web request.
Imports Cylaza.Sysatro.CAS.CoreFunctions
Imports System.Web
Imports System.Resources
Imports System.IO
Imports System.Web.Hosting
Imports System.Reflection
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Globalization


Imports System.Globalization.CultureInfo

Partial Public Class OPBillDAL
    ''' <summary>
    ''' Returns True only after the VISITKEY and VISIT_DOCTORS rows are both committed, and False
    ''' after rollback and logging. Both rows carry the same generated key (VSC_SLNO and
    ''' VSC_SLNOUNIQ), which links them. TaxRequired, True by default, is stored as 'Y' or 'N' in
    ''' VSC_TAXREQ.
    ''' </summary>
    Public Function DirectBill(ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, Optional ByVal TaxRequired As Boolean = True) As Boolean
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim otraTrana As OleDb.OleDbTransaction
        Dim iValueRoundOff, RoundOff, NetAmount As Double
        Dim strOut, sScCode, sPack, vstNo As String
        Dim iOldRowCount, iOldIcd, iOpcVatper As Integer
        Dim sAccno, sBal, sVscSlno, sMrd As String
        Dim sClCode, sPdCode, sScBilltype, sScTaxtype As String
        Dim sVtslnoOP As String
        Dim sSQL As String
        Dim sVscNo As String
        vstNo = ""

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            ' The transaction starts before the key is generated, so key generation and both
            ' inserts either all persist at Commit or are all undone by Rollback.
            otraTrana = ocnConnection.BeginTransaction
            ocmdCommand.Transaction = otraTrana

            '**************************************************************************************
            '                            Generate VisitKey And Update
            '**************************************************************************************
            sSQL = "SELECT gen_visitkey(SYSDATE,?) from dual"
            ' gen_visitkey is evaluated with the current SYSDATE and the clinic code. Its scalar
            ' result becomes the visit key used by both inserts, and it is trimmed before binding.
            ocmdCommand.CommandText = sSQL
            ' The command object is reused for every statement, so parameters are cleared each
            ' time. OleDb binds "?" markers by position, so leftover values would shift every
            ' binding.
            ocmdCommand.Parameters.Clear()
            ocmdCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            sVscNo = ocmdCommand.ExecuteScalar()

            ' VSD_BILLGENERATED starts as 'N', which is the state GetPatientVisitDetails filters
            ' on. The tax flag is written into the SQL as a literal, and it can only be Y or N.
            sSQL = " INSERT INTO VISITKEY ( VSC_SLNO , VSD_DATE , PT_NO , VSD_BILLGENERATED,VSC_MHCODE,VSC_TAXREQ)"
            sSQL = sSQL & " VALUES ( " & "?" & " , SYSDATE ,  "
            sSQL = sSQL & "?" & " ,'N',?,'" & IIf(TaxRequired, "Y", "N") & "') "

            ocmdCommand.CommandText = sSQL
            ocmdCommand.Parameters.Clear()
            ocmdCommand.Parameters.AddWithValue("?", sVscNo.Trim)
            ocmdCommand.Parameters.AddWithValue("?", ptno.Trim)
            ocmdCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ocmdCommand.ExecuteNonQuery()

            ' The doctor row is marked unbilled ('N'), flagged as a direct bill and stamped with
            ' the session UserCode. If that session value is missing, ToString throws, and the
            ' catch rolls back the VISITKEY insert as well.
            sSQL = " INSERT INTO VISIT_DOCTORS ( VSC_SLNOUNIQ , DO_CODE , VSC_BILLSTATUS , REMARKS,DOC_MHCODE,Opc_Uscode,Opc_Directbl) "
            sSQL = sSQL & " VALUES ( " & "?" & " , ? ,  "
            sSQL = sSQL & "'N' ,'DIRECT BILL OPTION FROM WEB CONSOLIDATE',?,?,'Y') "

            ocmdCommand.CommandText = sSQL
            ocmdCommand.Parameters.Clear()
            ocmdCommand.Parameters.AddWithValue("?", sVscNo.Trim)
            ocmdCommand.Parameters.AddWithValue("?", docode.Trim)
            ocmdCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ocmdCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode").ToString)
            ocmdCommand.ExecuteNonQuery()

            ' Commit runs only after both inserts succeed. Any earlier exception skips it and
            ' lands in the rollback path.
            otraTrana.Commit()
            ocnConnection.Close()

            Return True

        Catch ex As Exception
            ' otraTrana is still Nothing when opening the connection or BeginTransaction fails.
            ' The check prevents a NullReferenceException inside the handler.
            If otraTrana IsNot Nothing Then
                If otraTrana IsNot Nothing Then otraTrana.Rollback()
            End If
            ' The log entry records the class and method names, the exception message and the
            ' request RawUrl. The method then reports failure as False instead of rethrowing.
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts non-cancelled Visitmast rows whose Vsc_Slnouniq belongs to a visit key of this
    ''' patient and clinic dated on dtVisit's calendar day. Returns 0 on error.
    ''' </summary>
    Public Function GetPatientVisitCount(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String) As Integer
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim odtResult As New DataTable
        Dim iCount As Integer = 0

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            ' The day window runs from 00:00:00 to 23:59:59 of dtVisit, and dtVisit's own time is
            ' ignored. Invariant-culture "dd/MM/yyyy" keeps the day-first order that the
            ' 'dd/mm/yyyy' mask expects. For example, day 5 of month 3 becomes '05/03/' followed
            ' by the year, whatever the server culture is.
            strSQL = "Select Nvl(Count(Visitmast.Vsc_Slno),0) VisitCount From Visitmast Where Visitmast.Vsc_Cancel Is Null And" & vbTab & _
                     "Visitmast.Vsc_Slnouniq In (Select Visitkey.Vsc_Slno From Visitkey Where Visitkey.Vsd_Date Between" & _
                       " To_Date( '" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') And To_Date( '" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')" & _
                       " And Visitkey.Pt_No = ? " & _
                       " And Vsc_Mhcode = ?)"

            ocmdCommand.CommandText = strSQL
            ' The patient is added before the clinic code because Pt_No's marker comes first in
            ' the SQL text.
            ocmdCommand.Parameters.AddWithValue("?", If(ptNo, ""))
            ocmdCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            Using ordResult As OleDbDataReader = ocmdCommand.ExecuteReader
                odtResult.Load(ordResult)
            End Using

            ' COUNT returns one row even when nothing matches, so the usual result is 0 from Nvl
            ' rather than an empty table. The value is converted to Integer on assignment.
            If odtResult.Rows.Count > 0 Then
                iCount = odtResult.Rows(0).Item("VisitCount")
            End If

            Return iCount

        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return iCount
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the customer's Cuc_Visitrequired value as text, or "N" when no customer row exists
    ''' or the query fails. A null column yields "" through DBNull.ToString, not "N".
    ''' </summary>
    Public Function VisitReqForCustomer(ByVal cuCode As String) As String
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim odtResult As New DataTable
        Dim sVisitReq As String
        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            strSQL = "Select Cuc_Visitrequired VisitReq From Customer Where Cu_Code = ? "
            ocmdCommand.CommandText = strSQL
            ocmdCommand.Parameters.AddWithValue("?", If(cuCode, ""))

            Using odrResult As OleDb.OleDbDataReader = ocmdCommand.ExecuteReader
                odtResult.Load(odrResult)
            End Using

            If odtResult.Rows.Count > 0 Then
                sVisitReq = odtResult.Rows(0).Item("VisitReq").ToString
            Else
                sVisitReq = "N"
            End If

            Return sVisitReq

        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "N"
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists visit keys for the patient, clinic and day that are not yet billed, newest key first.
    ''' Doctor rows are outer-joined, so a key without a doctor row still appears, with bill status
    ''' defaulting to 'N' and VSC_TAXREQ to 'Y'.
    ''' </summary>
    Public Function GetPatientVisitDetails(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String, Optional ByVal doCode As String = "", Optional ByVal strStatus As String = "N") As DataTable
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim odtResult As New DataTable
        Dim iCount As Integer = 0

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection
            Dim sCondition As String
            ' sCondition is only set when doCode is given. Otherwise it is Nothing, which
            ' concatenates as an empty string and adds no filter.
            If doCode <> "" Then
                sCondition = " And Visit_Doctors.Do_Code = ? And Vsc_Billstatus = ? "

            End If
            ' With doCode supplied, the Do_Code and bill status filters on Visit_Doctors columns
            ' drop keys that have no matching doctor row. Only the doctor's rows with the
            ' requested status (default "N") remain.
            strSQL = "Select Vsc_Slno,Nvl(Visit_Doctors.Vsc_Billstatus,'N') Vsc_Billstatus,Do_Code, Nvl(Vsd_Billgenerated,'N')Vsd_Billgenerated,Opc_Visitcompletion,Vsc_Reopened,nvl(VSC_TAXREQ,'Y') VSC_TAXREQ From Visitkey,Visit_Doctors " & _
                     "Where Visitkey.Vsc_Slno = Visit_Doctors.Vsc_Slnouniq(+) And Vsd_Billgenerated = 'N' " & _
                     "And Pt_No = ?" & _
                     " And Vsd_Date Between To_Date('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') And To_Date('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') And Visitkey.Vsc_Mhcode = ? " & sCondition & "Order By Vsc_Slno Desc"
            ocmdCommand.CommandText = strSQL
            ocmdCommand.Parameters.AddWithValue("?", If(ptNo, ""))
            ocmdCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            ' These two markers follow Pt_No and Vsc_Mhcode in the SQL text, so they must be added
            ' after those two parameters to bind correctly.
            If doCode <> "" Then
                ocmdCommand.Parameters.AddWithValue("?", doCode)
                ocmdCommand.Parameters.AddWithValue("?", If(strStatus, ""))
            End If

            Using ordResult As OleDbDataReader = ocmdCommand.ExecuteReader
                odtResult.Load(ordResult)
            End Using

            ' On error the method returns the same empty DataTable, not Nothing, so callers can
            ' test Rows.Count either way.
            Return odtResult

        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return odtResult
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the visit-based OP credit flag for the session's HoCode, defaulting to 'N' when the
    ''' column is null. The column is exposed under the alias Opc_Visitbasedonopcredit, which
    ''' differs from the source column name, so callers must read the alias.
    ''' </summary>
    Public Function GetVisitReqFromOpparm() As DataTable
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim odtResult As New DataTable

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            strSQL = "Select Nvl(Opc_Visitbasedopcredit,'N') Opc_Visitbasedonopcredit From VW_OPPARAM where MH_CODE=?"
            ocmdCommand.CommandText = strSQL
            ' A missing HoCode session value binds as an empty string rather than failing the
            ' call.
            ocmdCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            Using ordResult As OleDbDataReader = ocmdCommand.ExecuteReader
                odtResult.Load(ordResult)
            End Using

            ' No matching parameter row gives an empty table, while an exception gives Nothing.
            Return odtResult

        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns rate, discount and co-pay percentages for a scheme, plan and clinic, with 0 when
    ''' those columns are null. Discount authority and category are outer-joined, so a scheme
    ''' lacking them still returns a row. Scc_Dacode and Scc_Dccode default to a single space.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function GetSchemeRate(ByVal scCode As String, ByVal pdCode As String, ByVal mhCode As String) As DataTable
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim odtResult As New DataTable

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            ' Insured is derived with Decode: a null plan code maps to 'N' and any other value
            ' maps to 'Y'. Because rows must also satisfy Pd_Code = pdCode, a matched row shows
            ' 'Y' unless the plan code is literally 'N'. In Oracle, Nvl(x,'') leaves descriptions
            ' null, because '' is null.
            strSQL = "Select Nvl(Scn_Oprate,0) Scn_Oprate,Nvl(Scn_Discountper,0) Scn_Discountper,Nvl(Scn_Copayper,0) Scn_Copayper, Decode(Nvl(Schemeop.Pd_Code,'N'),'N','N','Y')Insured,Nvl(Sc_Approvalreq,'N') Sc_Approvalreq,Nvl(Schemeop.Sc_Status,'N') Sc_Status, Nvl(Schemeop.Scc_Dacode,' ') Scc_Dacode," & _
                    "Nvl(Schemeop.Scc_Dccode,' ') Scc_Dccode, Nvl(Discountauthority.Dac_Desc,'')Dac_Desc,Nvl(Discountcategory.Dcc_Desc,'')Dcc_Desc From Schemeop,Discountauthority,Discountcategory Where Sc_Code = ? And Schemeop.Scc_Dacode=Discountauthority.Da_Code(+) And Schemeop.Scc_Dccode=Discountcategory.Dc_Code(+) And Pd_Code = ? And Scc_Mhcode = ? "

            ocmdCommand.CommandText = strSQL
            ' The bind order is scheme, plan, clinic, matching Sc_Code, Pd_Code and Scc_Mhcode as
            ' they appear in the WHERE clause.
            ocmdCommand.Parameters.AddWithValue("?", If(scCode, ""))
            ocmdCommand.Parameters.AddWithValue("?", If(pdCode, ""))
            ocmdCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            Using ordResult As OleDbDataReader = ocmdCommand.ExecuteReader()
                odtResult.Load(ordResult)
            End Using

            Return odtResult

        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the user's maximum discount percentages at a clinic: Noninsured from
    ''' Grn_Maxdiscoutper and Insured from Insured_Maxdiscoutper, each 0 when null. The result is an
    ''' empty table when the user has no row for the clinic, and Nothing on error.
    ''' </summary>
    Public Function UserWiseDiscount(ByVal usCode As String, ByVal mhCode As String) As DataTable
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim odtResult As New DataTable

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            strSQL = "Select Nvl(Grn_Maxdiscoutper,0) Noninsured,Nvl(Insured_Maxdiscoutper,0) Insured From Userclinics Where Us_Code = ? And Mh_Code = ? "
            ocmdCommand.CommandText = strSQL
            ocmdCommand.Parameters.AddWithValue("?", If(usCode, ""))
            ocmdCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            Using ordResult As OleDbDataReader = ocmdCommand.ExecuteReader()
                odtResult.Load(ordResult)
            End Using
            Return odtResult
        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the policy code of the insurance record linked to a visit key through Ins_Slno.
    ''' ExecuteScalar keeps only the first column of the first row, so with several matching
    ''' insurance rows just one Po_Code is returned. With no match the result is Nothing, which is
    ''' also the error result.
    ''' </summary>
    Public Function GetPolicyFromPatientInsurance(ByVal vscSlno As String) As String
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim sPolicyno As String = ""

        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString()
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection

            strSQL = "Select Po_Code From Patinsurance Where Ins_Slno In (Select Ins_Slno From Visitkey Where Vsc_Slno = ?)"
            ocmdCommand.CommandText = strSQL
            ocmdCommand.Parameters.AddWithValue("?", If(vscSlno, ""))

            sPolicyno = ocmdCommand.ExecuteScalar()

            Return sPolicyno

        Catch ex As Exception
            ahAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
End Class
