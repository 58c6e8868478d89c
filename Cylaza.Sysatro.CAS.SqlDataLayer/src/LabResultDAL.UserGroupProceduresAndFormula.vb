' Stores and reads the procedure list of each user group per module in USERGROUP_PGS. It also
' reads a procedure's formula and the test results that feed it, evaluates an expression on the
' Oracle server, and writes a computed result back to testresult. Each method opens and disposes
' its own OleDb connection from AppSettings, and the two writers work inside a transaction.
' Failures are logged through SaveTextToFile and come back as False, Nothing or "E" rather than as
' exceptions.
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports System.Collections.Generic

Imports System.Data
Imports System.Data.OleDb

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Replaces the procedure rows of one group for CMODULE in one transaction: it counts, deletes,
    ''' then inserts every item. The return type is undeclared, so True or False comes back as
    ''' Object.
    ''' </summary>
    Public Function SaveUserGroupWiseProcedures(ByVal ListOfProcedures As List(Of UserGroupProceduresDTO), ByVal CMODULE As String)

        Dim constr As New AppSettings
        Dim command As New OleDbCommand
        Dim Sqlstr As String = ""
        Dim connection As New OleDbConnection
        connection.ConnectionString = constr.GetConnectionString()

        ' The open and BeginTransaction run before Try, so a failure here reaches the caller as an
        ' exception, not as False.
        connection.Open()
        command.Connection = connection

        Dim sqltrans As OleDbTransaction

        sqltrans = connection.BeginTransaction()

        command.Transaction = sqltrans


        Try
            ' Only element 0 is used below. An empty list throws on dtUsergroup(0), rolls back and
            ' returns False.
            Dim dtUsergroup = (From p In ListOfProcedures Select New With {.UGCode = p.UGCode}).Distinct.ToList
            Dim nCnt As Integer = 0


            If Not IsNothing(dtUsergroup) Then


                ' The group key of the first item is written into the text, and CMODULE is bound
                ' trimmed. Rows of any other group found in the list are not counted or deleted.
                Sqlstr = "SELECT COUNT(*) FROM USERGROUP_PGS " & _
                    " WHERE GRP_KEY=" & Val(dtUsergroup(0).UGCode) & " and CMODULE=? "
                command.CommandText = Sqlstr
                command.Parameters.Clear()
                command.Parameters.AddWithValue("?", CMODULE.Trim)
                nCnt = command.ExecuteScalar
            End If

            Sqlstr = ""

            ' The delete runs only when rows exist, and it stays uncommitted until every insert
            ' has succeeded.
            If nCnt > 0 Then
                Sqlstr = "DELETE FROM USERGROUP_PGS " & _
                " WHERE GRP_KEY=" & Val(dtUsergroup(0).UGCode) & " and  CMODULE=? "

                command.CommandText = Sqlstr
                command.Parameters.Clear()
                command.Parameters.AddWithValue("?", CMODULE.Trim)
                Dim gh As Integer
                gh = command.ExecuteNonQuery

            End If

            Sqlstr = ""

            For Each objUsergrpProc As UserGroupProceduresDTO In ListOfProcedures

                With objUsergrpProc

                    Sqlstr = " INSERT INTO USERGROUP_PGS (PG_CODE, GRP_KEY,CMODULE) "
                    ' Each item's own UGCode is written into the text. PG_CODE and CMODULE bind by
                    ' position to the two "?" marks, so the two AddWithValue calls must keep this
                    ' order. A Nothing PGCode is sent as "".
                    Sqlstr = Sqlstr & "  VALUES (?, " & .UGCode & ",?) "

                    command.CommandText = Sqlstr
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("?", If(.PGCode, ""))
                    command.Parameters.AddWithValue("?", CMODULE.Trim)
                    Dim ngh As Integer
                    ngh = command.ExecuteNonQuery

                End With
            Next

            ' A failure in any insert rolls back the delete as well, so the group keeps its
            ' previous rows.
            sqltrans.Commit()
            connection.Close()

            Return True

        Catch ex As Exception

            sqltrans.Rollback()

            constr.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False

        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns PG_CODE and GRP_KEY for one group and module, sorted by PG_CODE. An unknown group
    ''' gives an empty table. Unlike the save, CMODULE is not trimmed here, and a Nothing value is
    ''' sent as "".
    ''' </summary>
    Public Function GetUserGroupProcedures(ByVal UserGrp As Integer, ByVal CMODULE As String) As DataTable

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim dt As New DataTable
        Dim Sqlstr As String = ""

        Dim constr As New AppSettings

        Try

            conn.ConnectionString = constr.GetConnectionString()
            conn.Open()

            sClinicalUser = constr.GetClinicalUser

            cmd.Connection = conn

            Sqlstr = " SELECT PG_CODE,GRP_KEY FROM  "
            Sqlstr = Sqlstr & "       USERGROUP_PGS  "
            Sqlstr = Sqlstr & "       WHERE   "
            Sqlstr = Sqlstr & "       GRP_KEY =" & UserGrp & " and CMODULE=? "
            Sqlstr = Sqlstr & "          ORDER BY PG_CODE "


            cmd.CommandText = Sqlstr
            cmd.Parameters.AddWithValue("?", If(CMODULE, ""))


            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using


            conn.Close()

            Return dt

        Catch ex As Exception

            constr.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns PDC_FORMULA and PDC_DESC for one procedure code. An unknown code gives an empty
    ''' table, and a Nothing code throws inside Try and yields Nothing.
    ''' </summary>
    Public Function getProcedureFormula(ByVal TestPdCode As String) As DataTable

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim dt As New DataTable
        Dim Sqlstr As String = ""

        Dim constr As New AppSettings

        Try

            conn.ConnectionString = constr.GetConnectionString()
            conn.Open()

            sClinicalUser = constr.GetClinicalUser

            cmd.Connection = conn

            Sqlstr = " select PDC_FORMULA,PDC_DESC  from prodescription where pd_code=?  "
            cmd.CommandText = Sqlstr
            cmd.Parameters.AddWithValue("?", TestPdCode.Trim)

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            constr.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the stored result of one sub-procedure on one bill line, with its description.
    ''' </summary>
    Public Function GetResultForFormulaCalculation(ByVal Pd_Code As String, ByVal BmcSlno As String, ByVal BmcCnt As String) As DataTable

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim dt As New DataTable
        Dim Sqlstr As String = ""

        Dim constr As New AppSettings

        Try

            conn.ConnectionString = constr.GetConnectionString()
            conn.Open()

            sClinicalUser = constr.GetClinicalUser()

            cmd.Connection = conn

            ' NVL supplies defaults for missing values: an unchecked row reads 'N', an absent
            ' result reads 0 and an absent norm type reads 'C'. The inner join with prodescription
            ' drops results whose code has no description row.
            Sqlstr = " select nvl(tsc_checked,'N') tsc_checked,nvl(TSN_RESULT,0) TSN_RESULT,nvl(TSC_NORMTYPE,'C') TSC_NORMTYPE,"
            Sqlstr = Sqlstr & " prodescription.pdc_desc from testresult,prodescription where prodescription.pd_code=testresult.TSC_PDCODESUB and  "
            Sqlstr = Sqlstr & " TSC_PDCODESUB=? and bmc_slno=? and bmc_cnt=?"

            cmd.CommandText = Sqlstr
            cmd.Parameters.AddWithValue("?", Pd_Code.Trim)
            cmd.Parameters.AddWithValue("?", BmcSlno.Trim)
            ' BmcCnt is bound untrimmed, with Nothing sent as "", while the other two keys are
            ' trimmed.
            cmd.Parameters.AddWithValue("?", If(BmcCnt, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            constr.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Evaluates an expression by selecting it from Oracle's one-row dual table and returns the
    ''' value as text.
    ''' </summary>
    Public Function GetResultFromFormula(ByVal _Formula As String) As String

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim dt As New DataTable
        Dim Sqlstr As String = ""

        Dim constr As New AppSettings

        Try

            conn.ConnectionString = constr.GetConnectionString()
            conn.Open()

            cmd.Connection = conn

            ' The formula is placed in the statement unchanged, so it must already be a complete
            ' Oracle expression. For example, "(2+3)*4" gives "20".
            Sqlstr = " select " & _Formula.Trim & " from dual"

            cmd.CommandText = Sqlstr

            ' The conversion to String happens inside Try. Any database error, such as "1/0", is
            ' logged and returns "E", so callers must test for "E" before using the value.
            Return cmd.ExecuteScalar

        Catch ex As Exception

            constr.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "E"

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes a result to one testresult row and sets tsc_entered to 'Y', in its own transaction.
    ''' It returns the number as text, or "E" after a rollback.
    ''' </summary>
    Public Function UpdateResultEntry(ByVal Result As Double, ByVal _Test As String, ByVal _BmcSlno As String, ByVal _BmcCnt As String) As String

        Dim constr As New AppSettings
        Dim command As New OleDbCommand
        Dim Sqlstr As String = ""
        Dim connection As New OleDbConnection
        connection.ConnectionString = constr.GetConnectionString()

        connection.Open()
        command.Connection = connection

        Dim sqltrans As OleDbTransaction

        sqltrans = connection.BeginTransaction()

        command.Transaction = sqltrans


        Try

            ' The invariant culture keeps the decimal point a dot. For example, 12.5 is written as
            ' 12.5 rather than 12,5, which would break the SQL under a comma-decimal culture.
            Sqlstr = "Update testresult set TSN_RESULT=" & Result.ToString(System.Globalization.CultureInfo.InvariantCulture) & " , tsc_entered='Y' where TSC_PDCODESUB=? and BMC_SLNO=? and BMC_CNT=?"

            command.CommandText = Sqlstr
            command.Parameters.AddWithValue("?", _Test.Trim)
            command.Parameters.AddWithValue("?", _BmcSlno.Trim)
            command.Parameters.AddWithValue("?", _BmcCnt.Trim)
            ' The affected-row count is not checked, so keys that match nothing still commit and
            ' return the value.
            command.ExecuteNonQuery()

            sqltrans.Commit()
            connection.Close()

            ' This implicit conversion uses the current culture, so on a comma-decimal server 12.5
            ' comes back as "12,5", even though the SQL stored 12.5.
            Return Result

        Catch ex As Exception

            sqltrans.Rollback()

            constr.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return "E"
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

End Class
