' Looks up outpatient operation and theatre charges for a surgery code. Each method picks one of
' three queries: a package row, then a scheme row, then the base rate. Each opens its own
' connection from the AppSettings connection string, binds positional parameters, and loads the
' reader into a DataTable. On failure it logs and returns Nothing.
Imports System.Reflection
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core

Partial Public Class TheaterDAL


    ''' <summary>
    ''' A non-empty PkCode takes precedence over Sc_Code, and both fall back to the base rate.
    ''' Visitkey is used only in the package branch. A Nothing argument makes Trim throw inside the
    ''' Try, so the method logs and returns Nothing.
    ''' </summary>
    Public Function GetOPBasedOperationAmountDetails(ByVal SurgCode As String, ByVal MH_CODE As String, ByVal Sc_Code As String, ByVal PkCode As String, ByVal Visitkey As String) As DataTable
        Dim ocomponent As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim strSql As String = ""
        Try
            con.ConnectionString = ocomponent.GetConnectionString()
            con.Open()
            cmd.Connection = con
            If PkCode.Trim().Length > 0 Then
                ' The minimum rate always comes from opsuroperation through a scalar subquery that
                ' defaults to 0. The amount comes from the package surcharge row.
                strSql = "select nvl(PK_OPERATIONAMT,0) SRN_AMOUNT ,"
                strSql += "  nvl((SELECT  SRN_MINIMUMRATE"
                strSql += "   FROM opsuroperation"
                strSql += "  WHERE SR_CODE = ? AND OSC_MHCODE = ?),0) SRN_MINIMUMRATE"
                strSql += "  from TRNS_PKSURCHARGE where PKC_IPOP='O' and PK_OPUKSLNOORIPNO=? and PK_CODE=? and SR_CODE= ?"
                ' OleDb binds by position, not by name, so the order must follow the ? marks: the
                ' subquery's surgery and MH codes first, then visit key, package code and surgery
                ' code.
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                cmd.Parameters.AddWithValue("?", MH_CODE.Trim)
                cmd.Parameters.AddWithValue("?", Visitkey.Trim)
                cmd.Parameters.AddWithValue("?", PkCode.Trim)
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
            ElseIf Sc_Code.Trim.Length > 0 Then

                ' discAmount is a percentage of the amount. For example, SRN_AMOUNT 2000 with
                ' SRN_DISCOUNTPER 10 gives 10*2000/100 = 200. A null or zero discount yields 0
                ' through decode.
                strSql = "             SELECT nvl(SRN_AMOUNT,0) SRN_AMOUNT,nvl( SRN_DISCOUNTPER,0)  SRN_DISCOUNTPER, decode(nvl( SRN_DISCOUNTPER,0),0,0,((nvl( SRN_DISCOUNTPER,0)*nvl(SRN_AMOUNT,0))/100)) as discAmount,nvl(SRN_COPAYPER,0) SRN_COPAYPER,"
                strSql += "  nvl((SELECT  SRN_MINIMUMRATE"
                strSql += "   FROM opsuroperation"
                strSql += "  WHERE SR_CODE = ? AND OSC_MHCODE = ?),0) SRN_MINIMUMRATE"
                strSql += "   FROM opsuroperationscheme"
                strSql += "  WHERE SR_CODE = ? AND OSC_MHCODE = ? and SC_CODE=?"
                ' Surgery and MH codes are bound twice because the subquery and the outer WHERE
                ' each have their own placeholders.
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                cmd.Parameters.AddWithValue("?", MH_CODE.Trim)
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                cmd.Parameters.AddWithValue("?", MH_CODE.Trim)
                cmd.Parameters.AddWithValue("?", Sc_Code.Trim)

            Else
                ' Unlike the other branches, SRN_AMOUNT is not wrapped in nvl here, so a null
                ' amount reaches the caller as DBNull.
                strSql = "             SELECT SRN_AMOUNT,nvl(SRN_MINIMUMRATE,0) SRN_MINIMUMRATE"
                strSql += "   FROM opsuroperation"
                strSql += "  WHERE SR_CODE = ? AND OSC_MHCODE = ?"
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                cmd.Parameters.AddWithValue("?", MH_CODE.Trim)
            End If

            cmd.CommandText = strSql
            ' Load reads every row before the Using closes the reader. No matching row gives an
            ' empty table that still has its columns.
            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(rdr)
            End Using
            con.Close()
            Return Dt
        Catch ex As Exception
            ' Any failure is logged with the method name and the request URL, and Nothing is
            ' returned, so callers must tell Nothing apart from an empty table.
            ocomponent.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                     " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close also runs after the success path; closing an already closed OleDbConnection
            ' does nothing.
            con.Close()
            cmd.Dispose()
            con.Dispose()
            ocomponent = Nothing
        End Try

    End Function


    ''' <summary>
    ''' The codes after MH_CODE are optional and default to empty, so a two-argument call reads the
    ''' base theatre rate. The package branch needs VisitKey as well.
    ''' </summary>
    Public Function GetOPBasedThaterAmountDetails(ByVal SurgCode As String, ByVal MH_CODE As String, Optional ByVal scCode As String = "", Optional ByVal pkCode As String = "", Optional ByVal VisitKey As String = "") As DataTable
        Dim ocomponent As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim strSql As String = ""
        Try
            con.ConnectionString = ocomponent.GetConnectionString()
            con.Open()
            cmd.Connection = con
            If pkCode.Trim.Length > 0 Then
                ' Package theatre percentage and amount are aliased SRN_PER and SRN_AMOUNT, so
                ' callers read the same column names whichever branch ran.
                strSql = "select nvl(PK_THEATERPER,0) SRN_PER, nvl(PK_THEATERANT,0) SRN_AMOUNT from TRNS_PKSURCHARGE where PKC_IPOP='O' and PK_OPUKSLNOORIPNO=? and PK_CODE=? and SR_CODE= ?"
                cmd.Parameters.AddWithValue("?", VisitKey.Trim)
                cmd.Parameters.AddWithValue("?", pkCode.Trim)
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)

            ElseIf scCode.Trim.Length > 0 Then
                strSql = " select nvl(SRN_PER,0) SRN_PER, nvl(SRN_AMOUNT,0) SRN_AMOUNT, nvl(SRN_DISCOUNTPER,0) SRN_DISCOUNTPER," _
                        & "nvl(SRN_COPAYPER,0)SRN_COPAYPER from opsurtheaterscheme where SC_CODE=? and SR_CODE=? and TSC_MHCODE=? "
                ' Binding order SC_CODE, SR_CODE, TSC_MHCODE follows the WHERE clause.
                cmd.Parameters.AddWithValue("?", scCode.Trim)
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                cmd.Parameters.AddWithValue("?", MH_CODE.Trim)
            Else
                ' Neither column is defaulted with nvl here, so nulls come back as DBNull.
                strSql = " select SRN_PER, SRN_AMOUNT from opsurtheater where SR_CODE=? and TSC_MHCODE=? "
                cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                cmd.Parameters.AddWithValue("?", MH_CODE.Trim)
            End If
            cmd.CommandText = strSql
            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(rdr)
            End Using
            con.Close()
            Return Dt
        Catch ex As Exception
            ocomponent.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As above, Nothing signals a failure, while an empty table means no matching rate.
            Return Nothing
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
            ocomponent = Nothing
        End Try
    End Function


End Class
