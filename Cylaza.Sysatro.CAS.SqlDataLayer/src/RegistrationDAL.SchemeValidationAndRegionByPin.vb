' Runs registration database lookups and one update against an Oracle database over OleDb:
' checking whether a patient's payment scheme is valid today, totalling unused advance payments,
' flagging a patient record as printed, reading scheme renewal days for a doctor, listing regions
' for a PIN code and reading outpatient parameters. Each method opens its own connection from the
' AppSettings connection string, binds values as positional ? parameters, and disposes the command
' and connection in Finally. Several methods read the hospital code from the session key HoCode,
' so they need a live HttpContext. Failures are logged through SaveTextToFile, then either turned
' into a fallback result or rethrown wrapped.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Math
Imports System.Type
Imports System.Int32
Imports System.Web.UI.Page

Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Returns the number of payment-type rows for this patient, hospital and scheme that cover
    ''' today. It returns 1 when the session hospital does not enforce scheme checks, and 0 on any
    ''' error, so callers can treat any value above zero as a valid scheme.
    ''' </summary>
    Function ValidPatientScheme(ByVal Pt_No As String, ByVal mhCode As String, ByVal scCode As String) As Integer
        Dim oDbFunctions As New AppSettings
        Dim oCon As New OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        Dim sClinicalUser As String = ""
        Dim nRowsAffected As String = "0"
        Dim strPaymentMHC As String = ""
        Try
            oCon.ConnectionString = oDbFunctions.GetConnectionString()
            oCon.Open()
            sClinicalUser = oDbFunctions.GetClinicalUser
            cmd.Connection = oCon

            ' Nvl maps a null flag to 'N'. If the session hospital has no Multihospital row, the
            ' scalar is Nothing, which VB compares as unequal to "Y", so the scheme check is
            ' skipped.
            strSQL = "Select Nvl(Mhc_Schemefrom_Patientpayment,'N') Mhc_Schemefrom_Patientpayment From Multihospital Where Mh_Code = ? "
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("Mh_Code", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            strPaymentMHC = cmd.ExecuteScalar()
            If strPaymentMHC = "Y" Then


                strSQL = "  Select Count(*)  From Patient_Paymenttype "
                strSQL = strSQL & " Where Pt_No = ? "
                strSQL = strSQL & " And Mh_Code = ? "
                strSQL = strSQL & " And Sc_Code = ? "
                ' Trunc drops the time of day, so both ends of the validity range are inclusive: a
                ' row valid from today to today still counts.
                strSQL = strSQL & " And Trunc(Sysdate) >= Ptd_Validfrom "
                strSQL = strSQL & " And Trunc(Sysdate) <= Ptd_Validto  "
                cmd.CommandText = strSQL
                ' The command is reused, so the Mh_Code bound for the first query must be cleared;
                ' OleDb binds by position, and a leftover value would shift every placeholder.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("Pt_No", If(Pt_No, ""))
                cmd.Parameters.AddWithValue("Mh_Code", If(mhCode, ""))
                cmd.Parameters.AddWithValue("Sc_Code", If(scCode, ""))
                nRowsAffected = cmd.ExecuteScalar()
            Else
                ' A hospital that does not take schemes from patient payment accepts any scheme.
                nRowsAffected = 1
            End If
            Return nRowsAffected
        Catch ex As Exception
            ' Logging reads the request's RawUrl, so this handler also needs a current
            ' HttpContext; the 0 it returns reads as no valid scheme to callers.
            oDbFunctions.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's total unspent advance at a hospital as a string. For example, an advance
    ''' of 500 with 200 settled and no refund contributes 300. Errors are logged and rethrown
    ''' wrapped.
    ''' </summary>
    Function CheckAdvanceAmtPatient(ByVal Pt_No As String, ByVal mhcode As String, ByVal sModule As String) As String
        Dim oDbFunctions As New AppSettings
        Dim oCon As New OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        Dim sRsAdvanceAmount, sresult As String
        sRsAdvanceAmount = "0"
        Try
            oCon.ConnectionString = oDbFunctions.GetConnectionString()
            oCon.Open()
            sClinicalUser = oDbFunctions.GetClinicalUser
            cmd.Connection = oCon
            ' The inner query computes each advance's remaining balance, treating a null settled
            ' or refund amount as 0. The outer Nvl(Sum) gives 0 rather than null when nothing
            ' qualifies, and an aggregate always yields one row.
            strSQL = " select nvl(sum(netamt),0) amt from (SELECT  NVL(OPADVANCE.ARN_AMOUNT,0)  - (NVL(ARD_SETTLED,0)+ NVL(ARN_REFUND,0))NetAmt "
            strSQL = strSQL & " FROM OPADVANCE where ( OPADVANCE.PT_NO = ?  ) and            "
            strSQL = strSQL & " ( OPADVANCE.ARC_CANCEL IS NULL ) AND                    "
            ' Only advances with a positive balance are summed, so fully used or over-refunded
            ' advances cannot pull the total down.
            strSQL = strSQL & " OPADVANCE.ARN_AMOUNT  - (NVL(ARD_SETTLED,0)+ NVL(ARN_REFUND,0)) > 0 and"
            strSQL = strSQL & " OPADVANCE.MH_CODE = ? "
            ' BL, PB and OP restrict the sum to advances flagged for billing, pharmacy or
            ' outpatient use; any other module value applies no usage filter.
            If sModule = "BL" Then
                strSQL = strSQL & " AND OPADVANCE.OPC_BILL ='Y' "
            ElseIf sModule = "PB" Then
                strSQL = strSQL & " AND OPADVANCE.OPC_PHARM ='Y' "
            ElseIf sModule = "OP" Then
                strSQL = strSQL & " AND OPADVANCE.OPC_OP ='Y' "
            End If
            strSQL = strSQL & ")"

            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("PT_NO", If(Pt_No, ""))
            cmd.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            sRsAdvanceAmount = cmd.ExecuteScalar
            If sRsAdvanceAmount Is Nothing Then sRsAdvanceAmount = "0"
            sresult = sRsAdvanceAmount
            Return sresult

        Catch ex As Exception
            oDbFunctions.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets the patient's PTC_RECORDPRINT flag to Y inside a transaction when it is still N or
    ''' null, returning True. On an error it rolls back, logs and returns False.
    ''' </summary>
    Function UpdateRecordPrint(ByVal ptno As String) As Boolean

        Dim oDbFunctions As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim oDbTransaction As OleDb.OleDbTransaction = Nothing
        Dim oCon As New OleDbConnection
        Dim sqlstr As String = ""
        Dim strres As String
        Try
            oCon.ConnectionString = oDbFunctions.GetConnectionString()
            oCon.Open()
            cmd.Connection = oCon
            oDbTransaction = oCon.BeginTransaction()
            cmd.Transaction = oDbTransaction
            sqlstr = "select NVL(PTC_RECORDPRINT,'N') PTC_RECORDPRINT from patient where pt_no = ?  "
            cmd.CommandText = sqlstr
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("pt_no", If(ptno, ""))
            strres = cmd.ExecuteScalar
            ' A missing patient gives Nothing here, which does not equal "N", so no update runs
            ' and True is still returned.
            If strres = "N" Then

                sqlstr = "     update patient set PTC_RECORDPRINT = 'Y'  where pt_no = ? "
                cmd.CommandText = sqlstr
                ' The same pt_no was bound for the select; adding it again without clearing would
                ' leave two values for one placeholder.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("pt_no", If(ptno, ""))
                cmd.ExecuteNonQuery()
                oDbTransaction.Commit()
            End If
            Return True
        Catch ex As Exception
            If oDbTransaction IsNot Nothing Then oDbTransaction.Rollback()
            oDbFunctions.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the renewal days stored for a doctor under a scheme at the session hospital. A null
    ''' column becomes 0 through Nvl. When no row matches, the Nothing scalar converts to 0 in the
    ''' Integer.
    ''' </summary>
    Function GetSchemeOpDocRenewDays(ByVal docode As String, ByVal schemecode As String) As Integer
        Dim oDbFunctions As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strSQL As String = ""
        Dim nSchemeOpDocRenewDays As Integer = 0
        Try
            oCon.ConnectionString = oDbFunctions.GetConnectionString()
            oCon.Open()
            sClinicalUser = oDbFunctions.GetClinicalUser
            cmd.Connection = oCon
            strSQL = " select nvl(DON_REWDAYS,0) from schemeopdocfee where do_code = ?    "
            strSQL = strSQL & " and sc_code = ?   and "
            strSQL = strSQL & " doc_mhcode = ? "
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("do_code", If(docode, ""))
            cmd.Parameters.AddWithValue("sc_code", If(schemecode, ""))
            cmd.Parameters.AddWithValue("doc_mhcode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            nSchemeOpDocRenewDays = cmd.ExecuteScalar
            Return nSchemeOpDocRenewDays
        Catch ex As Exception
            oDbFunctions.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active regions with the given PIN, joined to their taluk, district and state. It can
    ''' also filter by a word within the region description and cap the result at nRows. sWord must
    ''' not be Nothing, because Trim is called on it.
    ''' </summary>
    Function GetRegionAgainstPin(ByVal sWord As String, ByVal pin As String, Optional ByVal sMode As String = "", Optional ByVal nRows As Integer = 0) As DataTable
        Dim oDbFunctions As New AppSettings
        Dim oCon As New Data.OleDb.OleDbConnection()
        Dim cmd As New Data.OleDb.OleDbCommand
        Dim objclsonhelp As New ClassDbFunctions
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            oCon.ConnectionString = oDbFunctions.GetConnectionString()
            oCon.Open()
            cmd.Connection = oCon
            strSQL = "Select Rg_Code,Rgc_Desc,Region.Rgc_Pin,Taluk.Tk_Code,Taluk.Tkc_Desc, "
            strSQL = strSQL & "District.Dt_Code,District.Dt_Desc,State.St_Code,State.St_Desc "
            strSQL = strSQL & "From Region,Taluk,District,State "
            ' The (+) markers are Oracle outer joins, so a region is kept even when its taluk,
            ' district or state is missing; those columns then come back null.
            strSQL = strSQL & "Where Region.Tk_Code = Taluk.Tk_Code(+) "
            strSQL = strSQL & "And Taluk.Dt_Code = District.Dt_Code(+) "
            strSQL = strSQL & "And District.St_Code = State.St_Code(+) "
            strSQL = strSQL & "And Nvl(Region.Rgc_Status,'N') = 'Y' "
            ' Putting (+) on the status tests makes an inactive taluk, district or state blank its
            ' columns instead of dropping the region. Only the region itself must be active, and a
            ' null region status counts as inactive.
            strSQL = strSQL & "And District.Dtc_Status(+) = 'Y' "
            strSQL = strSQL & "And Taluk.Tkc_Status(+) = 'Y' "
            strSQL = strSQL & "And State.Stc_Status(+) = 'Y' "
            strSQL = strSQL & "And Region.Rgc_Pin = ? "
            ' Parameters are added in the order their ? markers appear, because OleDb binds by
            ' position: the pin comes first, then the optional word.
            cmd.Parameters.AddWithValue("Rgc_Pin", If(pin, ""))
            If sWord.Trim.Length > 0 Then
                strSQL = strSQL & " And Upper(Region.Rgc_Desc) Like ? "
                ' The word is uppercased and wrapped in %, so it matches anywhere in the
                ' uppercased description; for example, "nag" becomes %NAG%.
                cmd.Parameters.AddWithValue("Rgc_Desc", "%" & sWord.ToUpper() & "%")
            End If
            strSQL = strSQL & " Order By Rgc_Desc"
            If nRows > 0 Then
                ' The rows are sorted before the cap, so it keeps the first nRows alphabetically.
                ' A value of 0 or less means no cap.
                strSQL = "select * from (" & strSQL & ") where Rownum <= " & nRows
            End If
            cmd.CommandText = strSQL
            Using redValues As Data.OleDb.OleDbDataReader = cmd.ExecuteReader

                dt.Load(redValues)

            End Using

            oCon.Close()
            Return dt
        Catch ex As Exception
            oDbFunctions.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the six listed VW_OPPARAM columns for the session hospital into a table, which is
    ''' empty when that hospital has no row. Errors are logged and rethrown wrapped.
    ''' </summary>
    Public Function Getauthright() As DataTable
        Dim oDbFunctions As New AppSettings
        Dim oCon As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim ds As New DataTable
        Dim strSQL As String = ""

        Try


            oCon.ConnectionString = oDbFunctions.GetConnectionString()
            oCon.Open()
            cmd.Connection = oCon
            strSQL = " select OPC_ACCEPTDISCOUNTCATEGORY,opc_acceptauthority,OPN_CROSSCONSULTDAYS,opc_newregtype,OPC_NATIONALIDFORMAT,OPC_MOBILENOFORMAT "
            strSQL = strSQL & " from VW_OPPARAM where MH_CODE = ? "
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("MH_CODE", If(CStr(HttpContext.Current.Session("HoCode")), ""))


            Using redValues As OleDb.OleDbDataReader = cmd.ExecuteReader

                ds.Load(redValues)

            End Using
            oCon.Close()
            Return ds
        Catch ex As Exception
            oDbFunctions.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
End Class
