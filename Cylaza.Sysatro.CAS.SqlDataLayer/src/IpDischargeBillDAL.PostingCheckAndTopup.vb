' Data-access routines for inpatient discharge billing that use a fresh OleDb connection per call.
' CheckPostingOfIP compares a discharge bill's date with the latest inpatient posting date for the
' bill's MH code. GetTopupDetails lists a patient insurance record's policy, scheme and billing
' customer. Both bind parameters positionally with "?". On any exception, both log the method
' name, message and request URL through AppSettings.SaveTextToFile and return Nothing, so callers
' must handle Nothing as well as the normal result.
Imports System.Data.SqlClient
Imports Cylaza.CAS.DTO.InsuranceClaimProcessing
Imports Cylaza.CAS.DTO.Billing
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.CAS.DTO.Utility
Imports Cylaza.CAS.DTO

Imports System.Configuration

Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Returns "1" when the latest 'IPP' posting date for the bill's MH code is on or after the
    ''' bill date, and "0" otherwise, including when no bill row matches. Example: a bill dated the
    ''' 5th, truncated to midnight, and a posting at 10:00 on the 5th give "1".
    ''' </summary>
    Public Function CheckPostingOfIP(ByVal dmcslno As String) As String

        Dim appsetting As New AppSettings()
        Dim Dt As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sql As String = ""
        Dim sReturnMsg As String = "0"
        Dim DtPostDate As Date
        Dt = New DataTable
        Try
            con.ConnectionString = appsetting.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sql = "SELECT Trunc(Dmd_Date) Dmd_Date,Mh_Code "
            sql = sql + "FROM Disbillmast "
            sql = sql + "WHERE Dmc_Slno      = ? "
            cmd.CommandText = sql
            ' A null serial number is bound as an empty string, so it matches no bill and the
            ' result stays "0".
            cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using

            If Dt.Rows.Count > 0 Then
                sql = "SELECT MAX(POD_DATE) POD_DATE "
                sql = sql + "FROM post "
                sql = sql + "WHERE POC_FLAG = 'IPP' "
                sql = sql + "AND MH_CODE= ? "
                sql = sql + "GROUP BY MH_CODE "

                cmd.CommandText = sql
                ' The command object is reused, and positional parameters would otherwise keep the
                ' first query's value in front of the new one.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", Dt.Rows(0)("MH_CODE").ToString())

                ' GROUP BY returns no row when the MH code has no 'IPP' postings, so ExecuteScalar
                ' gives Nothing. CDate turns Nothing into the earliest Date, the comparison below
                ' fails, and the result stays "0".
                DtPostDate = CDate(cmd.ExecuteScalar())
                If Not IsDBNull(Dt.Rows(0)("DMD_DATE")) Then
                    ' Only the bill date is truncated, so any posting time on the bill's day still
                    ' counts as on or after it.
                    If DtPostDate >= Dt.Rows(0)("DMD_DATE") Then
                        sReturnMsg = "1"
                    End If
                End If
            End If

            Return sReturnMsg
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the policy, scheme and billing-customer rows for one patient insurance serial number
    ''' within an MH code. The query shape depends on the "Multi" app setting and the hospital's
    ''' central flag.
    ''' </summary>
    Public Function GetTopupDetails(ByVal insSlno As String, ByVal mhcode As String) As DataTable
        Dim appsetting As New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Dim strSQLCenTral As String = ""
        Dim Dt As New DataTable
        Try

            con.ConnectionString = appsetting.GetConnectionString()
            con.Open()
            ' Sets the class-level clinical user field as a side effect, even though the query
            ' below does not use it.
            sClinicalUser = appsetting.GetClinicalUser()
            Dim HospitalCen As Object

            cmd.Connection = con
            ' Uses the first value returned from HOSPITAL. Convert.ToString turns a missing value
            ' into an empty string, which is not "Y".
            strSQLCenTral = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = strSQLCenTral
            HospitalCen = Convert.ToString(cmd.ExecuteScalar())

            Dim hosType As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            ' A missing "Multi" setting is treated as "N", the single-query form. Any other value
            ' selects the UNION form.
            If IsNothing(hosType) Then hosType = "N"
            If hosType = "N" Then
                sql += "SELECT POC_NAME , "
                sql += "  INS_POLICYNO, "
                sql += "  patinsurance.INS_SLNO,CUSTOMER.CUC_NAME customer "
                sql += "FROM patinsurance , "
                sql += "  POLICYMASTER , "
                sql += "  insurancemaster, "
                sql += "  schememast, "
                sql += "  Tpamaster, "
                sql += "Customer "
                sql += "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                sql += "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                sql += "AND patinsurance.in_code   = insurancemaster.in_code "
                ' The Oracle (+) outer join keeps insurance rows that have no TPA.
                sql += "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                sql += "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                sql += "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                sql += "AND Patinsurance.Ins_Slno  =? "
                ' Each AddWithValue must stay in the same order as its "?" in the SQL. Moving a
                ' fragment without its parameter binds values to the wrong columns.
                cmd.Parameters.AddWithValue("?", If(insSlno, ""))
                sql += "AND Patinsurance.PTC_MHCODE    =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                ' For a central hospital, the rows are further limited to the session's HoCode,
                ' for both the patient insurance MH code and the policy MH code.
                If HospitalCen = "Y" Then
                    sql += "   AND PATINSURANCE.PTC_MHCODE=? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                    sql += "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                sql += "  order by INS_SLNO asc "
            Else
                sql += "SELECT POC_NAME , "
                sql += "  INS_POLICYNO, "
                sql += "  patinsurance.INS_SLNO,CUSTOMER.CUC_NAME customer "
                sql += "FROM patinsurance , "
                sql += "  POLICYMASTER , "
                sql += "  insurancemaster, "
                sql += "  schememast, "
                sql += "  CUSTOMER "
                sql += "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                sql += "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                sql += "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                sql += "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                sql += "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                sql += "AND Patinsurance.Ins_Slno   =? "
                cmd.Parameters.AddWithValue("?", If(insSlno, ""))
                sql += "AND Patinsurance.PTC_MHCODE =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sql += "AND POLICYMASTER.MH_CODE    = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                ' This first half covers insurance without a TPA, where the billing customer is
                ' the insurer's customer.
                sql += "AND PATINSURANCE.TP_CODE   IS NULL "
                sql += "UNION ALL "
                sql += "SELECT POC_NAME , "
                sql += "  INS_POLICYNO, "
                sql += "  patinsurance.INS_SLNO,CUSTOMER.CUC_NAME customer "
                sql += "FROM PATINSURANCE, "
                sql += "  INSURANCEMASTER, "
                sql += "  POLICYMASTER, "
                sql += "  SCHEMEMAST, "
                sql += "  TPAMASTER, "
                sql += "  CUSTOMER "
                sql += "WHERE PATINSURANCE.IN_CODE  = INSURANCEMASTER.IN_CODE "
                sql += "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                sql += "AND PATINSURANCE.TP_CODE    = POLICYMASTER.TP_CODE "
                sql += "AND PATINSURANCE.TP_CODE    = TPAMASTER.TP_CODE "
                sql += "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                ' For TPA rows, the billing customer is the insurer's customer when
                ' INC_BILLINGCUSTOMERINTPA is 'Y'. Otherwise, including when it is null, it is the
                ' TPA's customer.
                sql += "AND decode(nvl(INSURANCEMASTER.INC_BILLINGCUSTOMERINTPA,'N'),'Y', INSURANCEMASTER.CU_CODE,TPAMASTER.CU_CODE)  = CUSTOMER.CU_CODE "
                sql += "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                sql += "AND Patinsurance.Ins_Slno   =? "
                cmd.Parameters.AddWithValue("?", If(insSlno, ""))
                sql += "AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sql += "AND POLICYMASTER.MH_CODE    = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            End If

            ' The SQL text is assigned only after every parameter has been added, so the
            ' placeholders and the parameter list match one to one.
            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using

            Return Dt

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here means the query failed, while an empty table means no insurance rows
            ' matched.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
